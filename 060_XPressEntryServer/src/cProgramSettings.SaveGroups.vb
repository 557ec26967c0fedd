' Writes groups of program settings to the database as named key/value rows through
' SaveSettingToDB, with every write sharing one connection and transaction. SaveAllSetting opens
' the connection, starts the transaction, and runs the naming-convention group before the logging
' group. Each group stops at its first failed write and returns False. Any failure or exception
' rolls back the whole batch, so the stored settings are either all updated or left as they were.
Imports Ralvaria.Forms.PropertyGridEx
Imports Ralvaria.Utilities
Imports Ralvaria.RFID.Models
Imports XPressEntry
Imports Ralvaria.Controls
Imports System.Management
Imports System.Data.Common
Imports XPressEntryForms

Partial Public Class cProgramSettings

    ''' <summary>
    ''' Numeric log levels and limits are turned into strings with CStr before storing. A False from
    ''' SaveSettingToDB returns at once, so keys after the failing one are not written, and sErr is
    ''' passed through to carry the error text back.
    ''' </summary>
    Public Function SaveLogging(ByRef sErr As String, ByVal conn As DbConnection, ByVal trans As DbTransaction) As Boolean
        If Not SaveSettingToDB("data_manager_log_level", CStr(m_SettingsVariables.ILogLevelDataManager), sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("desktop_log_level", CStr(m_SettingsVariables.ILogLevelDesktop), sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("rfid_log_level", CStr(m_SettingsVariables.ILogLevelRFID), sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("service_log_level", CStr(m_SettingsVariables.ILogLevelService), sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("handheld_log_level", CStr(m_SettingsVariables.ILogLevelHandheld), sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("max_log_size", CStr(m_SettingsVariables.IMaxLogSize), sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("max_log_age", CStr(m_SettingsVariables.IMaxLogAge), sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("log_purge_minutes", CStr(m_SettingsVariables.ILogPurgeMinutes), sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("include_guid_in_dm_log", m_SettingsVariables.IncludeGUIDINDataManagerLog, sErr, conn, trans) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Reports success without writing anything, so a caller sees True and the transaction is left
    ''' unchanged.
    ''' </summary>
    Public Function SaveOther(ByRef sErr As String, ByVal conn As DbConnection, ByVal trans As DbTransaction) As Boolean
        Return True
    End Function

    Public Function SaveNamingConventions(ByRef sErr As String, ByVal conn As DbConnection, ByVal trans As DbTransaction) As Boolean
        If Not SaveSettingToDB("nc_door", m_SettingsVariables.NCDoor, sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("nc_user", m_SettingsVariables.NCUser, sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("nc_zone", m_SettingsVariables.NCZone, sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("nc_plural_door", m_SettingsVariables.NCPluralDoor, sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("nc_plural_user", m_SettingsVariables.NCPluralUser, sErr, conn, trans) Then Return False
        If Not SaveSettingToDB("nc_plural_zone", m_SettingsVariables.NCPluralZone, sErr, conn, trans) Then Return False

        Return True

    End Function

    Public Sub SaveAllSetting()

        Dim err As String = ""
        Dim success As Boolean = False

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing

        Try

            ' If creating or opening the connection throws, trans stays Nothing, so the Finally
            ' block skips both commit and rollback and only disposes the connection.
            conn = m_db.CreateDbConnection(err)
            conn.Open()
            trans = conn.BeginTransaction()

            ' Exit Sub still runs Finally with success False, so a failure in the logging group
            ' also rolls back the naming-convention writes already made.
            If Not SaveNamingConventions(err, conn, trans) Then Exit Sub
            If Not SaveLogging(err, conn, trans) Then Exit Sub

            success = True

        Catch ex As Exception
            success = False
            err = ex.Message
        Finally
            If trans IsNot Nothing Then
                If success Then
                    trans.Commit()

                Else
                    trans.Rollback()
                End If
            End If

            If trans IsNot Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            ' Close is skipped when Open never succeeded.
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If

            If trans IsNot Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

        End Try

    End Sub

End Class
