Imports XPressEntry
Imports Ralvaria.DatabaseSync

''' <summary>
''' One denial reason with the text colours shown for it, built from packed ARGB integers as they
''' appear in the invalid_colors string.
''' </summary>
Public Class InvalidDisplayColor
    Public Forecolor As Color
    Public Backcolor As Color
    Public sInvalidReason As String

    Public Sub New(ByVal reason As String, ByVal ifore As Integer, ByVal iback As Integer)
        ' FromArgb(Integer) reads alpha from the high byte, so opaque colours arrive as negative
        ' values, e.g. opaque red is -65536 (&HFFFF0000).
        Forecolor = Color.FromArgb(ifore)
        Backcolor = Color.FromArgb(iback)
        sInvalidReason = reason
    End Sub
End Class
Friend Module modXPEColors

#Region "Initial Color Definitions"
    'Use these if Server Variables have not yet been initialized!
    Public ReadOnly COLOR_YELLOW_AUTHORIZE As Color = Color.FromArgb(&HFF, &HFF, &H0)      'Yellow page background color
    Public ReadOnly COLOR_YELLOW_EXIT As Color = Color.FromArgb(&HFC, &HFE, &H74)          'Yellow-ish exit color nd auth-with-monitor color
    Public ReadOnly COLOR_CYAN_AUTO As Color = Color.FromArgb(&H6D, &HFC, &HFA)            'Cyan page background coulor - Auto mode
    Public ReadOnly COLOR_GREEN_ENTER_EXIT As Color = Color.FromArgb(&H4, &H82, &H4)       'Green page background color    
    Public ReadOnly COLOR_GREEN_AUTHORIZED As Color = Color.FromArgb(0, 128, 0)            'Green page background color
    Public ReadOnly COLOR_GREEN_EXITING_APPLICATION As Color = Color.FromArgb(&H4, &HCA, &H4) 'Green page background color
    Public ReadOnly COLOR_RED_CONNECTION_FAILURE As Color = Color.FromArgb(&HCC, 0, 0)     'Red page / lblAction backcolor
    Public ReadOnly COLOR_RED_DENIED As Color = Color.FromArgb(&HC0, 0, 0)                 'Red page background color
    Public ReadOnly COLOR_RED_OCCUPANCY_FAILURE As Color = Color.FromArgb(&HD4, &H2, &H4)   'Red page background color
    Public ReadOnly COLOR_RED_USER_NOT_ALLOWED As Color = Color.FromArgb(&HCC, &H2, &H4)   'Red page background color
    Public ReadOnly COLOR_BATTERY_LOW_RED As Color = Color.FromArgb(&HD6, 0, 0)            'Battery Low red background color
    Public ReadOnly COLOR_BATTERY_LOW_WHITE As Color = Color.FromArgb(&HFC, &HFE, &HFC)    'Battery Low white background color
    Public ReadOnly COLOR_USER_NOT_FOUND_RED As Color = Color.FromArgb(&HD4, &H2, &H4)
    Public ReadOnly COLOR_LOGIN_BLUE As Color = Color.FromArgb(&H4, &H2, &H84)
#End Region

    ''' <summary>
    ''' These six defaults are what ParseCustomColors returns for any key missing from the settings
    ''' string.
    ''' </summary>
    Public ReadOnly DEFAULT_FOREGROUND_COLOR_UNKNOWN As Color = Color.Black                'The default (unknown) foreground color. Only the color is stored in the DB.
    Public ReadOnly DEFAULT_BACKGROUND_COLOR_UNKNOWN As Color = COLOR_YELLOW_AUTHORIZE     'The default (unknown) background color. Only the color is stored in the DB.
    Public ReadOnly DEFAULT_FOREGROUND_COLOR_INVALID As Color = Color.White                'The default (invalid) foreground color. Only the color is stored in the DB.
    Public ReadOnly DEFAULT_BACKGROUND_COLOR_INVALID As Color = COLOR_RED_DENIED     'The default (invalid) background color. Only the color is stored in the DB.
    Public ReadOnly DEFAULT_FOREGROUND_COLOR_VALID As Color = Color.White                  'The default (valid) foreground color. Only the color is stored in the DB.
    Public ReadOnly DEFAULT_BACKGROUND_COLOR_VALID As Color = COLOR_GREEN_AUTHORIZED     'The default (valid) background color. Only the color is stored in the DB.

    ''' <summary>
    ''' Disconnected and retry share one default, so they look the same until retry gets its own
    ''' setting.
    ''' </summary>
    Public ReadOnly DEFAULT_COLOR_CONNECTED_SERVER As Color = Color.FromArgb(93, 93, 93)
    Public ReadOnly DEFAULT_COLOR_DISCONNECTED_SERVER As Color = Color.FromArgb(234, 40, 40)
    Public ReadOnly DEFAULT_COLOR_SERVER_CONNECTION_RETRY As Color = Color.FromArgb(234, 40, 40)

    'Parse the passed string and give back a color if found
    Public Function ParseColor(ByVal sURL As String, ByVal sSection As String, ByVal cDefault As Color) As Color
        Dim iColor As String
        Dim oColor As Object
        iColor = ParseURL(sURL, sSection)
        ' cDefault is returned only when the section is absent or empty; a present value is always
        ' converted.
        oColor = cDefault
        If Not String.IsNullOrEmpty(iColor) Then
            ' A result of -1 gives opaque white (&HFFFFFFFF), not cDefault. Values outside the
            ' Integer range cannot be narrowed for FromArgb.
            oColor = Color.FromArgb(NullToLong(iColor, -1))
        End If

        Return oColor
    End Function

#Region "Color Parsing and Building for ConfigRequest"
    'Custom Color Building-Parsing
    Public Sub ParseCustomColors(ByVal sColorB64 As String,
                                 ByRef cUnknownFore As Color,
                                 ByRef cUnknownBack As Color,
                                 ByRef cInvalidFore As Color,
                                 ByRef cInvalidBack As Color,
                                 ByRef cValidFore As Color,
                                 ByRef cValidBack As Color)

        ' Each key is looked up on its own, so a partial string still gives a full set, with
        ' defaults filling the gaps.
        cUnknownFore = ParseColor(sColorB64, "unknown_fore", DEFAULT_FOREGROUND_COLOR_UNKNOWN)
        cUnknownBack = ParseColor(sColorB64, "unknown_back", DEFAULT_BACKGROUND_COLOR_UNKNOWN)
        cInvalidFore = ParseColor(sColorB64, "invalid_fore", DEFAULT_FOREGROUND_COLOR_INVALID)
        cInvalidBack = ParseColor(sColorB64, "invalid_back", DEFAULT_BACKGROUND_COLOR_INVALID)
        cValidFore = ParseColor(sColorB64, "valid_fore", DEFAULT_FOREGROUND_COLOR_VALID)
        cValidBack = ParseColor(sColorB64, "valid_back", DEFAULT_BACKGROUND_COLOR_VALID)

    End Sub

    ''' <summary>
    ''' Output is plain "&amp;key=value" text, every pair led by "&amp;", e.g. black gives
    ''' "&amp;unknown_fore=-16777216". The key names must match ParseCustomColors exactly or those
    ''' colours fall back to defaults.
    ''' </summary>
    Public Function BuildCustomColorsB64(ByVal cUnknownFore As Color,
                                         ByVal cUnknownBack As Color,
                                         ByVal cInvalidFore As Color,
                                         ByVal cInvalidBack As Color,
                                         ByVal cValidFore As Color,
                                         ByVal cValidBack As Color) As String

        BuildCustomColorsB64 = ""

        BuildCustomColorsB64 &= "&unknown_fore=" & cUnknownFore.ToArgb
        BuildCustomColorsB64 &= "&unknown_back=" & cUnknownBack.ToArgb
        BuildCustomColorsB64 &= "&invalid_fore=" & cInvalidFore.ToArgb
        BuildCustomColorsB64 &= "&invalid_back=" & cInvalidBack.ToArgb
        BuildCustomColorsB64 &= "&valid_fore=" & cValidFore.ToArgb
        BuildCustomColorsB64 &= "&valid_back=" & cValidBack.ToArgb

    End Function
    'Parse connection status color
    'connected_color => ConnectedServerColor
    'disconnected_color => DisconnectedServerColor
    Public Sub ParseConnectionStatusColors(ByVal sColorB64 As String, ByRef cConnectedColor As Color, ByRef cDisconnectedColor As Color, ByRef cServerConnectionRetryColor As Color)
        cConnectedColor = ParseColor(sColorB64, "connected_color", DEFAULT_COLOR_CONNECTED_SERVER)
        cDisconnectedColor = ParseColor(sColorB64, "disconnected_color", DEFAULT_COLOR_DISCONNECTED_SERVER)
        cServerConnectionRetryColor = ParseColor(sColorB64, "connection_retry_color", DEFAULT_COLOR_SERVER_CONNECTION_RETRY)
    End Sub
    ''' <summary>
    ''' The key names must match ParseConnectionStatusColors, including "connection_retry_color".
    ''' </summary>
    Public Function BuildConnectionStatusColorsB64(ByVal cConnectedColor As Color, ByVal cDisconnectedColor As Color, ByVal cServerConnectionRetryColor As Color) As String
        BuildConnectionStatusColorsB64 = ""
        BuildConnectionStatusColorsB64 &= "&connected_color=" & cConnectedColor.ToArgb
        BuildConnectionStatusColorsB64 &= "&disconnected_color=" & cDisconnectedColor.ToArgb
        BuildConnectionStatusColorsB64 &= "&connection_retry_color=" & cServerConnectionRetryColor.ToArgb
    End Function

    ''' <summary>
    ''' Parse invalid_colors given from the server and put it into a list of structures
    ''' </summary>
    Public Function ParseInvalidColors(ByVal sColorB64 As String) As List(Of InvalidDisplayColor)
        Dim lInvalidDisplay As New List(Of InvalidDisplayColor)
        ' TrimEnd drops the closing ";" so that the trailing empty field is not counted as an
        ' extra item. An empty string still splits into one empty element and so returns Nothing,
        ' not an empty list. A Nothing argument throws here.
        Dim sInvalidArray As String() = sColorB64.TrimEnd(";"c).Split(";"c)
        Dim bAllColorsExist As Boolean = True
        'Reason;ForeColor;BackColor;
        For iIndex As Integer = 0 To sInvalidArray.Length - 1 Step 3
            ' A short final group throws away the whole result, including complete groups read
            ' before it, e.g. "A;1;2;B;3" returns Nothing.
            If iIndex + 2 > sInvalidArray.Length - 1 Then
                bAllColorsExist = False
                Exit For
            End If

            Dim sReason As String = sInvalidArray(iIndex)
            Dim sForeColor As String = sInvalidArray(iIndex + 1)
            Dim sBackColor As String = sInvalidArray(iIndex + 2)

            ' CInt throws on a colour field that is not numeric. A reason containing ";" shifts
            ' every field after it.
            lInvalidDisplay.Add(New InvalidDisplayColor(sReason, CInt(sForeColor), CInt(sBackColor)))
        Next

        If bAllColorsExist = False Then
            Return Nothing
        End If

        Return lInvalidDisplay
    End Function

    ''' <summary>
    ''' Build the invalid_colors string from a list of structures given
    ''' </summary>
    Public Function BuildInvalidColorsB64(ByVal lInvalidDisplay As List(Of InvalidDisplayColor)) As String
        Dim sReturn As String = ""

        If Not lInvalidDisplay Is Nothing Then
            For Each i As InvalidDisplayColor In lInvalidDisplay
                ' Each entry becomes "reason;fore;back;". A Nothing or empty list gives "", which
                ' ParseInvalidColors turns into Nothing.
                sReturn &= i.sInvalidReason & ";" & i.Forecolor.ToArgb & ";" & i.Backcolor.ToArgb & ";"
            Next
        End If

        Return sReturn
    End Function
#End Region

End Module
