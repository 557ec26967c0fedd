''' <summary>
''' Names the control messages as request and _ACK reply pairs, and turns any message kind into
''' readable words for display.
''' </summary>
Public Module modXPEControlMessages
#Region "CommMessages"
    Public Enum XPE_CONTROL_MESSAGES
        CUSTOM_MESSAGE
        CUSTOM_MESSAGE_ACK
        INSTALL_HH_SOFTWARE
        INSTALL_HH_SOFTWARE_ACK
        RESTART_SOFTWARE
        RESTART_SOFTWARE_ACK
        RESTART_HH
        RESTART_HH_ACK
        UPLOAD_AND_CHECK_HH_DB
        UPLOAD_AND_CHECK_HH_DB_ACK
        VACUUM_HH_DATABASE
        VACUUM_HH_DATABASE_ACK
        RUN_SCRIPT
        RUN_SCRIPT_ACK
        REMOTE_CONTROL
        REMOTE_CONTROL_ACK
        RUN_SQL
        RUN_SQL_ACK
        RUN_SCALAR_SQL
        RUN_SCALAR_SQL_ACK
        UPLOAD_FILE
        UPLOAD_FILE_ACK
        POWER_SETTINGS
        POWER_SETTINGS_ACK
        DB_INTEGRITY_CHECK
        DB_INTEGRITY_CHECK_ACK
        DB_RESET_AND_UPDATE
        DB_RESET_AND_UPDATE_ACK
        RESEND_BADGE_ACTIVITIES
        RESEND_BADGE_ACTIVITIES_ACK
    End Enum
#End Region


    ''' <summary>
    ''' Splits the enum name on underscores, lowercases each word, expands "hh" and "db", and
    ''' capitalizes the first letter, so UPLOAD_AND_CHECK_HH_DB_ACK becomes "Upload And Check
    ''' Handheld Database Ack". The expansions replace substrings, so any word containing those
    ''' letters would be changed too.
    ''' </summary>
    Public Function ConvertMessageTypeToString(ByVal sm As modXPEControlMessages.XPE_CONTROL_MESSAGES) As String
        Dim sMsg As String = sm.ToString

        Dim arr() As String = sMsg.Split("_")
        sMsg = ""
        For Each s As String In arr
            ' Empty pieces, as from doubled underscores, are skipped, so s(0) always exists.
            If String.IsNullOrEmpty(s) = False Then
                s = s.ToLower
                s = s.Replace("hh", "handheld")
                s = s.Replace("db", "database")
                s = s(0).ToString.ToUpper & s.Substring(1)
                sMsg &= s & " "
            End If
        Next s
        sMsg = sMsg.Trim

        Return sMsg
    End Function


End Module
