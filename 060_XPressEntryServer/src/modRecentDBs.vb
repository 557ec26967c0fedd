' Keeps a most-recent-first list of database connections in a text file in the app data folder,
' one entry per line in the form "type:connection". AddConnectionToRecentDBList loads the list,
' removes every copy of the new entry, puts it at the top and saves it. Saving drops empty lines.
' Read and save errors are swallowed, so a failure leaves an empty list or the old file.
Imports System.Collections.Specialized
Imports System.IO
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync

Module modRecentDBs

#Region "Public Constants"
    Public Const GLOBAL_RECENT_DBS_FILENAME As String = "recent_dbs.txt"


#End Region

#Region "Public Methods"

    Public Function CreateAndSaveGlobalRecentDBsList(ByVal bOverwrite As Boolean, ByVal sText As String, ByRef sErr As String) As Boolean

        'Default to failure
        Dim bOK As Boolean = False

        'Now make sure the common XPE recent DBs file exists in the appdata directory
        Dim sFile As String = ""
        Try
            sFile = GetAndCreateAppDataPath(True) & GLOBAL_RECENT_DBS_FILENAME
        Catch ex As Exception
            sErr = ex.Message
            Return False
        End Try

        'Write a blank file if nonexistent
        If Not File.Exists(sFile) Or bOverwrite Then
            Try
                File.WriteAllText(sFile, sText)
                bOK = True
            Catch ex As Exception
                sErr = ex.Message
                bOK = False
            End Try
        Else
            bOK = True
        End If

        Return bOK

    End Function

    Public Function GetRecentDBsList() As System.Collections.Specialized.StringCollection

        Dim sCol As New StringCollection
        Try


            ' A missing file, or any read error, yields an empty collection.
            If Not File.Exists(GetAndCreateAppDataPath(True) & GLOBAL_RECENT_DBS_FILENAME) Then
            Else
                'Load the saved list of recent DBs for the session
                Dim strArray() As String = File.ReadAllLines(GetAndCreateAppDataPath(True) & GLOBAL_RECENT_DBS_FILENAME)
                sCol.AddRange(strArray)
            End If

        Catch ex As Exception

        End Try

        Return sCol
    End Function

    Private Sub SaveRecentDBsList(ByVal r As StringCollection)
        Try


            Dim lSaveStrings As New List(Of String)
            For Each s As String In r
                If Not String.IsNullOrEmpty(s) Then
                    lSaveStrings.Add(s)
                End If
            Next

            ' With no entries the bound is -1, which makes an empty array, so an empty file is
            ' written.
            Dim sArr(lSaveStrings.Count - 1) As String
            lSaveStrings.CopyTo(sArr, 0)
            File.WriteAllLines(GetAndCreateAppDataPath(True) & GLOBAL_RECENT_DBS_FILENAME, sArr)
        Catch ex As Exception

        End Try

    End Sub

    Public Sub AddConnectionToRecentDBList(ByVal sConn As String, ByVal iConnType As DB_TYPES)
        If Not String.IsNullOrEmpty(sConn) Then

            ' For example, an enum value whose integer is 2 with connection "Server=x" is stored
            ' as "2:Server=x".
            Dim sConnStr As String = CStr(CInt(iConnType)) & ":" & sConn


            Dim lStrings As StringCollection = GetRecentDBsList()
            ' StringCollection.Remove removes only the first occurrence, so the loop runs until
            ' every duplicate is gone.
            Do While lStrings.Contains(sConnStr)
                lStrings.Remove(sConnStr)
            Loop

            lStrings.Insert(0, sConnStr)

            SaveRecentDBsList(lStrings)
        End If

    End Sub

#End Region

End Module
