' Reads and rewrites a KEY=VALUE environment file inside a web console installation folder. The
' constructor first checks the installation and then keeps the full path to that file.
' GetENVKVPairs parses the file into an ordered list of pairs. The setters take that list, replace
' or append pairs and write the whole file back through BuildStringFromLKV. Because the file is
' rebuilt from the parsed pairs, lines with an empty key are dropped, and a line without "=" comes
' back as "KEY=".
Imports System.Diagnostics
Imports System.IO
Public Class cWebEnvHelpers

#Region "Module Scope Constants"
    Private Const ENV_PATH As String = "www\.env"
    Private Const NGINX_CONFIG_PATH As String = "nginx\conf\nginx.conf"
#End Region

#Region "Module Scope Variables"
    Private m_sWebPath As String = ""
#End Region

#Region "Module Scope Methods"
    Public Sub New(ByVal sWebPath As String)

        Dim sError As String = ""
        If Not TestPath(sWebPath, sError) Then
            Throw New Exception(sError)
        End If

        ' The install path is joined directly to the relative file paths, so it must end with a
        ' separator. For example, "C:\web\" gives "C:\web\www\.env".
        m_sWebPath = sWebPath & ENV_PATH

    End Sub

    Private Function TestPath(ByVal sPath As String, ByRef sErr As String) As Boolean

        Dim bOK As Boolean = True

        ' The checks run in order, and the first missing item decides the message: the folder,
        ' then the web server config, then the env file.
        If Not Directory.Exists(sPath) Then
            bOK = False
            sErr = "XPressEntry Web Console not found at this path.  Please rerun the XPressEntry Web Console installation"
        ElseIf Not File.Exists(sPath & NGINX_CONFIG_PATH) Then
            bOK = False
            sErr = "XPressEntry Web Console installation found, but Nginx Web Server is missing.  Please rerun XPressEntry Web Console installation"
        ElseIf Not File.Exists(sPath & ENV_PATH) Then
            bOK = False
            sErr = "XPressEntry Web Console installation found, but some files are missing.  Please rerun XPressEntry Web Console installation"
        End If

        Return bOK
    End Function

    ''' <summary>
    ''' This matches the DataReceivedEventHandler signature for redirected process output and marks
    ''' standard-error lines with an "Error:" prefix.
    ''' </summary>
    Private Sub ErrorOutputHandler(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        WriteLine("Error:" & e.Data)
    End Sub
    Private Sub OutputHandler(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        WriteLine(e.Data)
    End Sub
    Public Function SetENVValue(ByVal sKey As String, ByVal sValue As String, ByRef sErr As String) As Boolean

        Dim bOK As Boolean = True
        Try

            'First read the current values from file
            Dim strArray() As String = File.ReadAllLines(m_sWebPath)
            Dim lKVP As List(Of KeyValuePair(Of String, String)) = GetENVKVPairs(sErr)

            ' FindIndex returns the first match, so only the first of any duplicate keys is
            ' replaced. An unknown key is appended at the end.
            Dim iIndex As Integer = lKVP.FindIndex(Function(x) x.Key = sKey)
            If iIndex > -1 Then
                lKVP(iIndex) = New KeyValuePair(Of String, String)(sKey, sValue)
            Else
                lKVP.Add(New KeyValuePair(Of String, String)(sKey, sValue))
            End If

            Dim sText As String = BuildStringFromLKV(lKVP)

            File.WriteAllText(m_sWebPath, sText)

        Catch ex As Exception
            sErr = ex.Message
            bOK = False
        End Try

        Return bOK

    End Function
    Public Function SetENVValues(ByVal lKVIn As List(Of KeyValuePair(Of String, String)), ByRef sErr As String, Optional ByRef bDataChanged As Boolean = False, Optional ByRef bOverwriteExistingValues As Boolean = True)

        Dim bOK As Boolean = True
        Try


            'First read the current values from file
            Dim strArray() As String = File.ReadAllLines(m_sWebPath)
            Dim lKVP As List(Of KeyValuePair(Of String, String)) = GetENVKVPairs(sErr)

            For Each kvp In lKVIn

                Dim iIndex As Integer = lKVP.FindIndex(Function(x) x.Key = kvp.Key)
                If iIndex > -1 Then

                    ' When overwriting is off, an existing key is changed only if its current
                    ' value is empty and the new value is not. Otherwise the existing value is
                    ' kept.
                    If (String.IsNullOrEmpty(lKVP(iIndex).Value) AndAlso Not String.IsNullOrEmpty(kvp.Value)) Or bOverwriteExistingValues Then
                        lKVP(iIndex) = kvp
                        bDataChanged = True
                    End If

                Else
                    lKVP.Add(kvp)
                    bDataChanged = True
                End If

            Next

            ' bDataChanged is never reset here, so a caller that passes True forces a rewrite even
            ' when nothing in the list changed.
            If bDataChanged Then
                Dim sText As String = BuildStringFromLKV(lKVP)

                File.WriteAllText(m_sWebPath, sText)
            End If

        Catch ex As Exception
            bOK = False
            sErr = ex.Message
        End Try

        Return bOK

    End Function

    Public Function GetENVKVPairs(ByRef sErr As String) As List(Of KeyValuePair(Of String, String))

        Dim lKVP As New List(Of KeyValuePair(Of String, String))

        Try

            'First read the current values from file
            Dim strArray() As String = File.ReadAllLines(m_sWebPath)

            For Each sLine In strArray
                ' Lines are split at the first "=" only, so values may contain "=". For example,
                ' "A=b=c" gives key "A" and value "b=c".
                Dim iPosOfEquals As Integer = sLine.IndexOf("=")

                Dim sKey As String = If(iPosOfEquals >= 0, sLine.Substring(0, iPosOfEquals), sLine)
                Dim sValue As String = If(iPosOfEquals >= 0, sLine.Substring(iPosOfEquals + 1), String.Empty)

                If Not String.IsNullOrEmpty(sKey) Then
                    lKVP.Add(New KeyValuePair(Of String, String)(sKey, sValue))
                End If

            Next

        Catch ex As Exception
            ' A read failure returns Nothing instead of an empty list, so callers must check for
            ' it.
            lKVP = Nothing
        End Try

        Return lKVP

    End Function

    ''' <summary>
    ''' A missing file, a missing key and an empty value all return "", and the caller cannot tell
    ''' them apart.
    ''' </summary>
    Public Function GetENVValueFromKey(ByVal sKey As String)


        Dim lKVP As List(Of KeyValuePair(Of String, String)) = GetENVKVPairs("")
        If lKVP Is Nothing Then
            Return ""
        End If
        Dim iIndex As Integer = lKVP.FindIndex(Function(x) x.Key = sKey)
        If iIndex < 0 Then
            Return ""
        End If

        Return lKVP(iIndex).Value

    End Function
    Public Function BuildStringFromLKV(ByVal lkv As List(Of KeyValuePair(Of String, String))) As String
        Dim sText As String = ""
        For Each item As KeyValuePair(Of String, String) In lkv
            sText &= item.Key & "=" & item.Value & vbNewLine
        Next

        Return sText
    End Function


    Public Function SetServiceHostName(ByVal sHostName As String, ByVal iHttpPort As Integer, ByVal iSSLPort As Integer, ByVal bSSLEnabled As Boolean, ByRef sErr As String, ByRef bDataChanged As Boolean) As Boolean

        Dim bOK As Boolean = True


        'First create the string
        Dim sProtocol As String = IIf(bSSLEnabled, "https://", "http://")
        Dim sPort As String = ":" & IIf(bSSLEnabled, iSSLPort, iHttpPort)
        Dim sFullURL As String = sProtocol & sHostName & sPort

        Dim sCurrentHostName As String = GetENVValueFromKey("XPE_SERVICE_URL")

        ' The file is written only when the URL differs. bDataChanged is set to True on a write
        ' and is never cleared.
        If sCurrentHostName <> sFullURL Then
            If Not SetENVValue("XPE_SERVICE_URL", sFullURL, sErr) Then
                bOK = False
                sErr = "Failed to set XPE_SERVICE_URL in the ENV: " & sErr
            Else
                bDataChanged = True
            End If

        End If

        Return bOK
    End Function


#End Region

End Class
