' Lets the user edit up to four timed windows and stores them as one string. Each window has a
' start time, a length in hours and minutes, and an entry-when-closed flag. The shared entry point
' puts the caller's string into m_sIntervals on the default form instance, shows the form modally,
' then returns m_sIntervals to the caller. Load parses that string into the four rows, and Accept
' rebuilds it from the checked rows. Each window is written as "start;minutes;true or false", and
' windows are joined with "&".
Imports Ralvaria.RFID
Public Class frmOverrideIntervals

    ''' <summary>
    ''' Holds the serialized windows passed between the shared entry point and the form. Only Accept
    ''' rewrites it, so after Cancel the caller gets back the string it passed in.
    ''' </summary>
    Private m_sIntervals As String
    ''' <summary>
    ''' Works on the default instance, so the same form object and its m_sIntervals are reused on
    ''' every call.
    ''' </summary>
    Public Shared Function ShowfrmOverrideIntervals(ByRef sIntervals As String) As DialogResult
        frmOverrideIntervals.m_sIntervals = sIntervals
        ShowfrmOverrideIntervals = frmOverrideIntervals.ShowDialog
        sIntervals = frmOverrideIntervals.m_sIntervals
    End Function

    Private Sub frmOverrideIntervals_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Every row starts off, and a row is switched on only when a parsed window fills it.
        chk1.Checked = False
        chk2.Checked = False
        chk3.Checked = False
        chk4.Checked = False


        ' An empty string leaves all four rows off.
        If m_sIntervals = "" Then Exit Sub


        ' iPos is the next free row. Skipped pieces do not use up a row, and pieces after the
        ' fourth match no Case and are dropped.
        Dim iPos = 1

        For Each dirInterval In m_sIntervals.Split("&")     'for each interval will be delimited by"&"
            Dim temp = dirInterval.Split(";")
            ' A piece with anything other than exactly three fields is skipped.
            If temp.Length <> 3 Then Continue For


            Dim dtStart As DateTime
            Dim tsLength As Int32
            Dim bEntry As Boolean

            For i = 0 To 2
                Select Case i
                    ' Only a time of day is saved, so the parsed value has that time on the
                    ' current date.
                    Case 0 : dtStart = Convert.ToDateTime(temp(0))
                    Case 1 : tsLength = temp(i)
                    ' Only the exact lowercase "true" sets the flag, and any other text reads as
                    ' false.
                    Case 2 : bEntry = (temp(i) = "true")
                End Select

            Next

            Dim hrs, mins As Int32  'length is stored in minutes but populated in the frmPanels as hours and minutes, so need to convert minutes to hours and minutes
            ' For example, 90 minutes gives 90 / 60 = 1.5, which floors to 1 hour, and 90 Mod 60
            ' leaves 30 minutes.
            hrs = Math.Floor(tsLength / 60)                 'whole number of hours
            mins = tsLength Mod 60                          'the remainder will be the minutes


            Select Case iPos
                Case 1
                    dtpStart1.Value = dtStart
                    nudHours1.Value = hrs
                    nudMinutes1.Value = mins
                    chkEntryWhenClose1.Checked = bEntry
                    chk1.Checked = True

                Case 2
                    dtpStart2.Value = dtStart
                    nudHours2.Value = hrs
                    nudMinutes2.Value = mins
                    chkEntryWhenClose2.Checked = bEntry
                    chk2.Checked = True

                Case 3
                    dtpStart3.Value = dtStart
                    nudHours3.Value = hrs
                    nudMinutes3.Value = mins
                    chkEntryWhenClose3.Checked = bEntry
                    chk3.Checked = True

                Case 4
                    dtpStart4.Value = dtStart
                    nudHours4.Value = hrs
                    nudMinutes4.Value = mins
                    chkEntryWhenClose4.Checked = bEntry
                    chk4.Checked = True
            End Select
            iPos += 1
        Next

    End Sub


    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        Dim lDir As New List(Of modXPEXPTSharedRFID.ExpectedDirectionIntervals)


        ' Rows are added in slot order. The length is minutes plus hours × 60, so 1 h 30 min
        ' becomes a 90-minute TimeSpan.
        If chk1.Checked Then
            Dim edi1 As New modXPEXPTSharedRFID.ExpectedDirectionIntervals
            Dim iLength As Int32 = 0
            edi1.dtStart = dtpStart1.Value
            iLength = Convert.ToInt32(nudMinutes1.Value)
            iLength = iLength + nudHours1.Value * 60
            edi1.tsLength = New TimeSpan(0, iLength, 0)
            edi1.bEntry = chkEntryWhenClose1.Checked
            lDir.Add(edi1)

        End If

        If chk2.Checked Then
            Dim edi2 As New modXPEXPTSharedRFID.ExpectedDirectionIntervals
            Dim iLength As Int32 = 0
            edi2.dtStart = dtpStart2.Value
            iLength = Convert.ToInt32(nudMinutes2.Value)
            iLength = iLength + nudHours2.Value * 60
            edi2.tsLength = New TimeSpan(0, iLength, 0)
            edi2.bEntry = chkEntryWhenClose2.Checked
            lDir.Add(edi2)
        End If

        If chk3.Checked Then
            Dim edi3 As New modXPEXPTSharedRFID.ExpectedDirectionIntervals
            Dim iLength As Int32 = 0
            edi3.dtStart = dtpStart3.Value
            iLength = Convert.ToInt32(nudMinutes3.Value)
            iLength = iLength + nudHours3.Value * 60
            edi3.tsLength = New TimeSpan(0, iLength, 0)
            edi3.bEntry = chkEntryWhenClose3.Checked
            lDir.Add(edi3)
        End If

        If chk4.Checked Then
            Dim edi4 As New modXPEXPTSharedRFID.ExpectedDirectionIntervals
            Dim iLength As Int32 = 0
            edi4.dtStart = dtpStart4.Value
            iLength = Convert.ToInt32(nudMinutes4.Value)
            iLength = iLength + nudHours4.Value * 60
            edi4.tsLength = New TimeSpan(0, iLength, 0)
            edi4.bEntry = chkEntryWhenClose4.Checked
            lDir.Add(edi4)
        End If


        ' On overlap the dialog stays open and nothing is written back, so the user can correct
        ' the rows.
        If TwoAreOverlapping(lDir) Then
            MsgBox("Two intervals are overlapping")
            Exit Sub
        End If

        m_sIntervals = ""
        Dim sIntervals As String = ""
        For Each dirInterval In lDir
            Dim s As String = BuildExpectedIntervalString(dirInterval)
            ' Windows that BuildExpectedIntervalString rejects, such as a row set to 0 h 0 min,
            ' are left out. "&" is placed only between entries that are kept.
            If s = "" Then Continue For
            If sIntervals <> "" Then sIntervals += "&"
            sIntervals += s
        Next dirInterval
        m_sIntervals = sIntervals

        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Writes only the start's time of day, in the current culture's short time format, followed by
    ''' the length in minutes and the flag. For example, an entry window of 90 minutes produces the
    ''' short time followed by ";90;true".
    ''' </summary>
    Private Function BuildExpectedIntervalString(edi As modXPEXPTSharedRFID.ExpectedDirectionIntervals)
        If edi Is Nothing Then Return ""
        ' A default DateTime start, or a length under one minute, returns "", and the caller then
        ' drops that window.
        If edi.dtStart = Nothing Then Return ""
        If edi.tsLength.TotalMinutes < 1 Then Return ""
        Return edi.dtStart.ToShortTimeString & ";" & edi.tsLength.TotalMinutes & ";" & IIf(edi.bEntry, "true", "false")
    End Function

    Private Function TwoAreOverlapping(lExpected As List(Of modXPEXPTSharedRFID.ExpectedDirectionIntervals)) As Boolean
        Dim bOverlapping As Boolean = False

        ' A single window cannot overlap anything. An empty list skips the loops and also returns
        ' False.
        If lExpected.Count = 1 Then Return bOverlapping

        For i = 0 To lExpected.Count - 1
            Dim l1 = lExpected(i)
            ' Every ordered pair is visited, so testing only whether l2 starts inside l1 catches
            ' overlap in either direction. The strict end comparison lets one window start exactly
            ' when another ends.
            For j = 0 To lExpected.Count - 1
                Dim l2 = lExpected(j)
                ' Is compares references, so this skips only the item itself. Two rows with
                ' identical values are separate objects and do count as overlapping.
                If l2 Is l1 Then Continue For
                ' For example, if l1 starts at 08:00 and runs 60 minutes, an l2 starting at 08:30
                ' falls inside it and returns True. The comparison uses the pickers' full DateTime
                ' values.
                If l1.dtStart <= l2.dtStart And l2.dtStart < l1.dtStart + l1.tsLength Then Return True
            Next j
        Next i

        Return False
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' A row's inputs can be edited only while its checkbox is on. Load and Accept use the checkbox
    ''' alone to decide whether a row holds a window.
    ''' </summary>
    Private Sub chk1_CheckedChanged(sender As Object, e As EventArgs) Handles chk1.CheckedChanged
        dtpStart1.Enabled = chk1.Checked
        nudHours1.Enabled = chk1.Checked
        nudMinutes1.Enabled = chk1.Checked
        chkEntryWhenClose1.Enabled = chk1.Checked
    End Sub

    Private Sub chk2_CheckedChanged(sender As Object, e As EventArgs) Handles chk2.CheckedChanged
        dtpStart2.Enabled = chk2.Checked
        nudHours2.Enabled = chk2.Checked
        nudMinutes2.Enabled = chk2.Checked
        chkEntryWhenClose2.Enabled = chk2.Checked
    End Sub

    Private Sub chk3_CheckedChanged(sender As Object, e As EventArgs) Handles chk3.CheckedChanged
        dtpStart3.Enabled = chk3.Checked
        nudHours3.Enabled = chk3.Checked
        nudMinutes3.Enabled = chk3.Checked
        chkEntryWhenClose3.Enabled = chk3.Checked
    End Sub

    Private Sub chk4_CheckedChanged(sender As Object, e As EventArgs) Handles chk4.CheckedChanged
        dtpStart4.Enabled = chk4.Checked
        nudHours4.Enabled = chk4.Checked
        nudMinutes4.Enabled = chk4.Checked
        chkEntryWhenClose4.Enabled = chk4.Checked
    End Sub

End Class
