''' <summary>
''' Defines the control message codes, where each command value is even and its acknowledgement is
''' the next odd value, and turns a code's enum name into spaced, capitalized words for display.
''' </summary>
Public Module modXPEControlMessages

    Public Enum XPE_CONTROL_MESSAGES As Integer
        ''' <summary>
        ''' NULL lies outside the command and acknowledgement pairs, and converting it gives Null.
        ''' </summary>
        NULL = -1 ' no message chosen
        CUSTOM_MESSAGE = 0
        CUSTOM_MESSAGE_ACK = 1
        INSTALL_HH_SOFTWARE = 2
        INSTALL_HH_SOFTWARE_ACK = 3
        RESTART_SOFTWARE = 4
        RESTART_SOFTWARE_ACK = 5
        RESTART_HH = 6
        RESTART_HH_ACK = 7
        UPLOAD_AND_CHECK_HH_DB = 8
        UPLOAD_AND_CHECK_HH_DB_ACK = 9
        VACUUM_HH_DATABASE = 10
        VACUUM_HH_DATABASE_ACK = 11
        RUN_SCRIPT = 12
        RUN_SCRIPT_ACK = 13
        REMOTE_CONTROL = 14
        REMOTE_CONTROL_ACK = 15
        RUN_SQL = 16
        RUN_SQL_ACK = 17
        RUN_SCALAR_SQL = 18
        RUN_SCALAR_SQL_ACK = 19
        UPLOAD_FILE = 20
        UPLOAD_FILE_ACK = 21
        POWER_SETTINGS = 22
        POWER_SETTINGS_ACK = 23
        DB_INTEGRITY_CHECK = 24
        DB_INTEGRITY_CHECK_ACK = 25
        DB_RESET_AND_UPDATE = 26
        DB_RESET_AND_UPDATE_ACK = 27
        RESEND_BADGE_ACTIVITIES = 28
        RESEND_BADGE_ACTIVITIES_ACK = 29
    End Enum

    ' For SendControlMessage()
    Public Function ConvertMessageTypeToString(ByVal sm As XPE_CONTROL_MESSAGES) As String
        Dim sText As String = sm.ToString

        'Turn each underscore-separated word into a capitalized word.
        Dim sSplit As String() = sText.Split("_"c)
        sText = ""
        For Each s As String In sSplit
            If Not String.IsNullOrEmpty(s) Then
                s = s.ToLower
                ' The replacements work on each lowercased word, so RESTART_HH_ACK becomes Restart
                ' Handheld Ack and UPLOAD_AND_CHECK_HH_DB becomes Upload And Check Handheld
                ' Database.
                s = s.Replace("hh", "handheld")
                s = s.Replace("db", "database")
                s = s.Chars(0).ToString.ToUpper & s.Substring(1)

                sText &= s & " "
            End If
        Next

        ' Removes the single trailing space left after the last word.
        sText = sText.Trim
        Return sText
    End Function
End Module
