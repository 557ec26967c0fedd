Imports System.IO
Imports Ralvaria.Utilities

''' modGlobalXPEINI
''' COULD Eventually be a part of modXpressEntry or modGeneral
''' Holds all of the global functions needed for setting up a global INI location in User.AppData at startup
''' Allows any EXE to load/check the default location for the XPress-EntryServer.INI
''' if applicable

Public Module modGlobalXPEINI

    Public Const GLOBAL_INI_FILENAME As String = "default_settings.ini"

    ''' Save out default save location as a global INI file
    Public Function CreateAndSaveGlobalINIIfNotExists(ByVal bOverwrite As Boolean, ByVal sText As String, ByRef sErr As String) As Boolean
        Dim bRes As Boolean = False
        Dim sDefaultGlobINIPath As String = ""

        Try
            ' The file name is appended directly, so the returned folder path must end with a
            ' directory separator.
            sDefaultGlobINIPath = (modGeneral.GetAndCreateAppDataPath(True) + GLOBAL_INI_FILENAME)
        Catch ex As Exception
            sErr = ex.Message
            Return False
        End Try
        Dim sFullIniName As String = sDefaultGlobINIPath
        ' Check if the global ini file name and path exists
        If Not File.Exists(sFullIniName) Or bOverwrite = True Then
            'create it with the specified text
            Try
                File.WriteAllText(sFullIniName, sText)
                bRes = True
            Catch ex As Exception
                sErr = ex.Message
                bRes = False
            End Try

        Else
            bRes = True
        End If

        Return bRes
    End Function


    ' Check if the global ini file name and path contains values
    ' format
    ' DB_TYPE, DB_PATH\DB_NAME
    ' SYNCHRONIZER_TYPE (XXRepServer, XPressEntryServer, SQLClient, NONE), Machine name, [certificate name]
    Public Function LoadGlobalINIValuesIntoHT(ByRef sErr As String, Optional ByVal sProvidedPath As String = "") As Hashtable
        Dim htres As Hashtable = Nothing
        Dim sDefaultGlobINIPath As String = ""

        If sProvidedPath = "" Then
            sDefaultGlobINIPath = (modGeneral.GetAndCreateAppDataPath(True) + GLOBAL_INI_FILENAME)
        Else
            ' sProvidedPath must end with a separator, because the file name is appended without
            ' one.
            sDefaultGlobINIPath = sProvidedPath + GLOBAL_INI_FILENAME
        End If

        Try

            If System.IO.File.Exists(sDefaultGlobINIPath) Then
                Dim lines As String() = System.IO.File.ReadAllLines(sDefaultGlobINIPath)
                If lines.Length > 0 Then
                    Dim sLine As String = lines(0)
                    ' InStr is 1-based, so the two Substring calls split around the first comma.
                    ' For example, "SQLITE,C:\db\x.db" has its comma at 7, giving "SQLITE" and
                    ' "C:\db\x.db". Later commas stay in the second part, and no spaces are
                    ' trimmed.
                    Dim iComma As Integer = InStr(sLine, ",")
                    ' A first line without a comma returns Nothing with sErr unchanged.
                    If iComma > 0 Then
                        htres = New Hashtable
                        htres("ConnectionType") = sLine.Substring(0, iComma - 1)
                        htres("ConnectionString") = sLine.Substring(iComma)

                        If lines.Length > 1 Then
                            sLine = lines(1)
                            iComma = InStr(sLine, ",")
                            If iComma > 0 Then
                                htres("SynchronizerMethod") = sLine.Substring(0, iComma - 1)
                                htres("SynchronizerMachineName") = sLine.Substring(iComma)
                            End If

                            If lines.Length > 2 Then
                                If Not String.IsNullOrEmpty(lines(2)) Then
                                    ' The third line is taken whole, commas included.
                                    htres("ServiceCertificateIdentity") = lines(2)
                                End If

                            End If
                        End If
                    End If
                End If
            Else
                sErr = "INI File doesn't exist at path: " & sDefaultGlobINIPath
            End If
        Catch ex As Exception
            sErr = ex.Message
            htres = Nothing
        End Try

        Return htres
    End Function

End Module
