' Registers a column definition and version number for each local lookup table in two shared
' hashtables, then passes each entry to g_dbConn.CreateTableIfNecessary inside one transaction.
' That transaction is committed before a second one fills composite text key columns from integer
' columns. The SQL for the fill is chosen by connection type: SqlConnection gets + concatenation
' with VARCHAR casts, and any other provider gets || with TEXT casts. Any failure returns False
' with the reason in sErr, either from the called method or from the caught exception.
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net.Http
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports OnGuardDataManagerPlugin.modOnGuardEnums

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Returns True only when both transactions commit. conn must already be open because
    ''' BeginTransaction is called on it directly.
    ''' </summary>
    Private Function CreateOnGuardTempTables(ByVal lstName As LISTS, ByRef conn As Common.DbConnection, ByRef sErr As String) As Boolean
        'create the appropraite tables if required
        g_htOnGuardTableVersions("LNL_WATCH_LISTS") = 0
        g_htOnGuardTableCreateStatements("LNL_WATCH_LISTS") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID VARCHAR(255), NAME TEXT)"
        g_htOnGuardTableVersions("LNL_Companies") = 0
        g_htOnGuardTableCreateStatements("LNL_Companies") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID VARCHAR(255), NAME TEXT)"
        g_htOnGuardTableVersions("Lnl_BadgeType") = 0
        g_htOnGuardTableCreateStatements("Lnl_BadgeType") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID VARCHAR(255), NAME TEXT, BadgeTypeClass INTEGER(32))"
        g_htOnGuardTableVersions("Lnl_BadgeStatus") = 0
        g_htOnGuardTableCreateStatements("Lnl_BadgeStatus") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID VARCHAR(255), NAME TEXT)"
        g_htOnGuardTableVersions("Lnl_Area") = 0
        g_htOnGuardTableCreateStatements("Lnl_Area") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID VARCHAR(255), NAME TEXT, AREATYPE INTEGER(11))"
        g_htOnGuardTableVersions("Lnl_Panel") = 0
        g_htOnGuardTableCreateStatements("Lnl_Panel") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID VARCHAR(255), NAME TEXT, SEGMENTID INTEGER(11))"
        ' Lnl_Reader and Lnl_AccessLevelReaderAssignment are the only tables given version 1. Both
        ' carry a TEXT key column that the second transaction builds from their integer columns.
        g_htOnGuardTableVersions("Lnl_Reader") = 1
        g_htOnGuardTableCreateStatements("Lnl_Reader") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID VARCHAR(255), NAME TEXT, PANELID INTEGER, READERID INTEGER, PANELREADERKEY TEXT)"
        g_htOnGuardTableVersions("Lnl_ReaderExitsArea") = 0
        ' The exits and enters tables also have a PANELREADERKEY column, but the fill below never
        ' writes to it here.
        g_htOnGuardTableCreateStatements("Lnl_ReaderExitsArea") = "(INTERNAL_ID INTEGER PRIMARY KEY, AREA TEXT, READER TEXT, PANELREADERKEY TEXT)"
        g_htOnGuardTableVersions("Lnl_ReaderEntersArea") = 0
        g_htOnGuardTableCreateStatements("Lnl_ReaderEntersArea") = "(INTERNAL_ID INTEGER PRIMARY KEY, AREA TEXT, READER TEXT, PANELREADERKEY TEXT)"

        g_htOnGuardTableVersions("Lnl_AccessLevel") = 0
        g_htOnGuardTableCreateStatements("Lnl_AccessLevel") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID VARCHAR(255), SEGMENTID INTEGER, NAME TEXT)"
        g_htOnGuardTableVersions("Lnl_AccessLevelReaderAssignment") = 1
        g_htOnGuardTableCreateStatements("Lnl_AccessLevelReaderAssignment") = "(INTERNAL_ID INTEGER PRIMARY KEY, ACCESSLEVELID INTEGER, READERID INTEGER, PANELID INTEGER, TIMEZONEID INTEGER, TEMPKEY TEXT)"

        g_htOnGuardTableVersions("Lnl_Timezone") = 0
        g_htOnGuardTableCreateStatements("Lnl_Timezone") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID VARCHAR(255), SEGMENTID INTEGER, NAME TEXT)"
        g_htOnGuardTableVersions("Lnl_TimezoneInterval") = 0

        'this maps each day of the week to a different property
        'if you created more than one interval in the interval drop down, it would show up on two different rows here
        'the trick would be to turn this into a many-many table
        'currently it doesn't seem to be worth the effort to do this
        '(Interval row 1 is the first interval "Default").  Days not selected are not enabled.".  So they are filements which are not True are false in the database
        g_htOnGuardTableCreateStatements("Lnl_TimezoneInterval") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID VARCHAR(255), TIMEZONEID INTEGER, STARTTIME VARCHAR(255), ENDTIME VARCHAR(255),MONDAY BOOLEAN,TUESDAY BOOLEAN,WEDNESDAY BOOLEAN, THURSDAY BOOLEAN, FRIDAY BOOLEAN, SATURDAY BOOLEAN, SUNDAY BOOLEAN,HOLIDAYTYPE1 BOOLEAN,HOLIDAYTYPE2 BOOLEAN,HOLIDAYTYPE3 BOOLEAN,HOLIDAYTYPE4 BOOLEAN,HOLIDAYTYPE5 BOOLEAN,HOLIDAYTYPE6 BOOLEAN,HOLIDAYTYPE7 BOOLEAN,HOLIDAYTYPE8 BOOLEAN)"

        ' tran is declared outside the Try so the Finally block can dispose whichever transaction
        ' is current. That includes one left without a Commit by an early Return False.
        Dim tran As DbTransaction = Nothing
        Try
            tran = conn.BeginTransaction
            ' Every creation call shares the same connection and transaction. The first one that
            ' fails returns at once, so later tables are not attempted, and sErr is handed on for
            ' the callee's message.
            If g_dbConn.CreateTableIfNecessary("LNL_WATCH_LISTS", g_htOnGuardTableCreateStatements("LNL_WATCH_LISTS"), g_htOnGuardTableVersions("LNL_WATCH_LISTS"), _
                             sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If

            If g_dbConn.CreateTableIfNecessary("LNL_Companies", g_htOnGuardTableCreateStatements("LNL_Companies"), g_htOnGuardTableVersions("LNL_Companies"), _
                             sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If

            If g_dbConn.CreateTableIfNecessary("Lnl_BadgeType", g_htOnGuardTableCreateStatements("Lnl_BadgeType"), g_htOnGuardTableVersions("Lnl_BadgeType"), _
                             sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If

            If g_dbConn.CreateTableIfNecessary("Lnl_BadgeStatus", g_htOnGuardTableCreateStatements("Lnl_BadgeStatus"), g_htOnGuardTableVersions("Lnl_BadgeStatus"), _
                            sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If

            If g_dbConn.CreateTableIfNecessary("Lnl_Area", g_htOnGuardTableCreateStatements("Lnl_Area"), g_htOnGuardTableVersions("Lnl_Area"), _
                             sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If

            ' Lnl_Reader is handled before Lnl_Panel even though it was registered after it. None
            ' of the definitions declares a foreign key, so the schema does not force this order.
            If g_dbConn.CreateTableIfNecessary("Lnl_Reader", g_htOnGuardTableCreateStatements("Lnl_Reader"), g_htOnGuardTableVersions("Lnl_Reader"), _
                         sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If

            If g_dbConn.CreateTableIfNecessary("Lnl_Panel", g_htOnGuardTableCreateStatements("Lnl_Panel"), g_htOnGuardTableVersions("Lnl_Panel"), _
                        sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If

            If g_dbConn.CreateTableIfNecessary("Lnl_ReaderExitsArea", g_htOnGuardTableCreateStatements("Lnl_ReaderExitsArea"), g_htOnGuardTableVersions("Lnl_ReaderExitsArea"), _
                        sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If

            If g_dbConn.CreateTableIfNecessary("Lnl_ReaderEntersArea", g_htOnGuardTableCreateStatements("Lnl_ReaderEntersArea"), g_htOnGuardTableVersions("Lnl_ReaderEntersArea"), _
             sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If


            If g_dbConn.CreateTableIfNecessary("Lnl_AccessLevel", g_htOnGuardTableCreateStatements("Lnl_AccessLevel"), g_htOnGuardTableVersions("Lnl_AccessLevel"), _
                            sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If

            If g_dbConn.CreateTableIfNecessary("Lnl_AccessLevelReaderAssignment", g_htOnGuardTableCreateStatements("Lnl_AccessLevelReaderAssignment"), g_htOnGuardTableVersions("Lnl_AccessLevelReaderAssignment"), _
                            sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If

            If g_dbConn.CreateTableIfNecessary("Lnl_Timezone", g_htOnGuardTableCreateStatements("Lnl_Timezone"), g_htOnGuardTableVersions("Lnl_Timezone"), _
                            sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If

            If g_dbConn.CreateTableIfNecessary("Lnl_TimezoneInterval", g_htOnGuardTableCreateStatements("Lnl_TimezoneInterval"), g_htOnGuardTableVersions("Lnl_TimezoneInterval"), _
                            sErr, conn, tran, Nothing, Nothing) = False Then
                Return False
            End If


            ' Committing here makes table creation permanent before the UPDATEs reference
            ' PANELREADERKEY and TEMPKEY. A failure in the fill below therefore cannot undo the
            ' tables already created.
            tran.Commit()
            tran = conn.BeginTransaction

            Dim strTemp As String

            'we're going to update a number of field to add key fiels, but we only need to do that on some
            If TypeOf conn Is SqlConnection = True Then
                ' Example: PANELID 3 and READERID 12 give "3:12". Only rows whose key is NULL or
                ' empty are touched, so existing keys are kept and repeated calls fill only rows
                ' still lacking one.
                strTemp = "UPDATE Lnl_Reader SET PANELREADERKEY=CAST(PANELID as VARCHAR(55)) + ':' + CAST(READERID AS VARCHAR(55)) WHERE (PANELREADERKEY IS NULL OR PANELREADERKEY='')"
                ' Only a negative result counts as failure. An update that matches zero rows still
                ' proceeds.
                If g_dbConn.ExecuteNonQuery(strTemp, sErr, conn, tran) < 0 Then
                    Return False
                End If
                ' Example: PANELID 3, READERID 12, ACCESSLEVELID 7 and TIMEZONEID 2 give
                ' "3:12:7:2". If any part is NULL, the whole concatenation is NULL, so that row
                ' stays unkeyed and matches the WHERE clause again on the next call.
                strTemp = "UPDATE Lnl_AccessLevelReaderAssignment SET TEMPKEY=CAST(PANELID as VARCHAR(55)) + ':' + CAST(READERID AS VARCHAR(55)) + ':' + CAST(ACCESSLEVELID AS VARCHAR(55)) + ':' + CAST(TIMEZONEID AS VARCHAR(55)) WHERE (TEMPKEY IS NULL OR TEMPKEY='')"
                If g_dbConn.ExecuteNonQuery(strTemp, sErr, conn, tran) < 0 Then
                    Return False
                End If
            Else
                ' Produces the same "panel:reader" text as the SqlConnection branch, so keys look
                ' alike whichever provider is used.
                strTemp = "UPDATE Lnl_Reader SET PANELREADERKEY=CAST(PANELID as TEXT) || ':' || CAST(READERID AS TEXT) WHERE (PANELREADERKEY IS NULL OR PANELREADERKEY='')"
                If g_dbConn.ExecuteNonQuery(strTemp, sErr, conn, tran) < 0 Then
                    Return False
                End If
                ' Uses the same four-part order as the SqlConnection form: panel, reader, access
                ' level, then timezone.
                strTemp = "UPDATE Lnl_AccessLevelReaderAssignment SET TEMPKEY=CAST(PANELID as TEXT) || ':' || CAST(READERID AS TEXT) || ':' || CAST(ACCESSLEVELID AS TEXT) || ':' || CAST(TIMEZONEID AS TEXT) WHERE (TEMPKEY IS NULL OR TEMPKEY='')"
                If g_dbConn.ExecuteNonQuery(strTemp, sErr, conn, tran) < 0 Then
                    Return False
                End If
            End If

            ' Both key fills commit together, so either both UPDATEs persist or, on an early
            ' return, neither does.
            tran.Commit()

            'done
            Return True

        Catch ex As Exception
            ' Exceptions from either transaction land here, including one from the second
            ' BeginTransaction. The first transaction may already be committed, so the tables can
            ' exist even though False is returned.
            sErr = modGeneral.GetExceptionText(ex, 25)
            Return False
        Finally
            ' tran is Nothing only if the first BeginTransaction threw. In every other case it
            ' refers to the latest transaction, whether committed or abandoned, and is disposed
            ' here.
            If tran IsNot Nothing Then
                tran.Dispose()
                tran = Nothing
            End If
        End Try
    End Function

End Class
