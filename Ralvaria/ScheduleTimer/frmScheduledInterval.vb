' A dialog that edits one "Base;Value" schedule entry from a base list and a value box, showing
' the next run time while it is edited. ShowScheduleTimerInterval loads the first entry of the
' given schedule and shows the dialog. On OK it writes back the edited entry and its next run. The
' None button closes with OK and an empty value, which clears the schedule.
Imports Schedule

Namespace ScheduleTimer

    ''' <summary>Edits a schedule string (see modSchedule): one entry of a base and a value.</summary>
    Public Class frmScheduledInterval
        Inherits Form

        Private ReadOnly cboBase As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Left = 12, .Top = 12, .Width = 120}
        Private ReadOnly txtValue As New TextBox With {.Left = 140, .Top = 12, .Width = 120}
        Private ReadOnly lblNext As New Label With {.Left = 12, .Top = 44, .Width = 250}
        Private ReadOnly btnOK As New Button With {.Text = "OK", .Left = 104, .Top = 72, .DialogResult = DialogResult.OK}
        Private ReadOnly btnClear As New Button With {.Text = "None", .Left = 184, .Top = 72}

        Public Sub New()
            Text = "Schedule"
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(272, 108)
            cboBase.Items.AddRange([Enum].GetNames(GetType(EventTimeBase)))
            Controls.AddRange({cboBase, txtValue, lblNext, btnOK, btnClear})
            AcceptButton = btnOK
            AddHandler cboBase.SelectedIndexChanged, AddressOf ShowNext
            AddHandler txtValue.TextChanged, AddressOf ShowNext
            ' Emptying the value makes IntervalString return "", so the caller's schedule becomes
            ' empty.
            AddHandler btnClear.Click, Sub()
                                           txtValue.Text = ""
                                           DialogResult = DialogResult.OK
                                       End Sub
        End Sub

        Private ReadOnly Property IntervalString As String
            Get
                ' An unselected base or a blank value gives "", which BuildIntervalFromString
                ' turns into Nothing.
                If cboBase.SelectedIndex < 0 OrElse txtValue.Text.Trim() = "" Then Return ""
                Return cboBase.Text & ";" & txtValue.Text.Trim()
            End Get
        End Property

        Private Sub ShowNext(sender As Object, e As EventArgs)
            Try
                Dim lst As List(Of ScheduledTime) = modSchedule.BuildIntervalFromString(IntervalString)
                ' A parse error from BuildIntervalFromString lands in Catch and disables OK. An
                ' empty entry clears the label and keeps OK enabled.
                lblNext.Text = If(lst Is Nothing, "", "Next: " & lst(0).NextRunTime(Now, False).ToString())
                btnOK.Enabled = True
            Catch ex As Exception
                lblNext.Text = "Invalid value"
                btnOK.Enabled = False
            End Try
        End Sub

        ''' <summary>Shows the dialog on sInterval; on OK sInterval holds the new schedule and dtNextRun its next run time.</summary>
        Public Function ShowScheduleTimerInterval(ByRef sInterval As String, ByRef dtNextRun As DateTime) As DialogResult
            ' Only the part before the first "|" is loaded, so "Daily;05:00|Weekly;1.08:00" edits
            ' and saves just "Daily;05:00".
            Dim a As String() = If(sInterval, "").Split("|"c)(0).Split(";"c)
            ' A base name not in the list, or an empty one, falls back to the first item.
            cboBase.SelectedIndex = Math.Max(0, cboBase.Items.IndexOf(a(0)))
            txtValue.Text = If(a.Length > 1, a(1), "")
            Dim res As DialogResult = ShowDialog()
            If res = DialogResult.OK Then
                sInterval = IntervalString
                Dim lst As List(Of ScheduledTime) = modSchedule.BuildIntervalFromString(sInterval)
                ' When the new schedule is empty, dtNextRun keeps the value the caller passed.
                If lst IsNot Nothing Then dtNextRun = lst(0).NextRunTime(Now, False)
            End If
            Return res
        End Function
    End Class

End Namespace
