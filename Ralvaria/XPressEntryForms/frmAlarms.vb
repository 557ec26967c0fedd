' Shows every alarm from the service in a list keyed by alarm id, with the newest on top. Rows are
' added or refreshed as alarms arrive or are updated, and updated rows are drawn grey. Notices
' from other threads are passed to the window's thread with BeginInvoke.
Imports Ralvaria.Models

Namespace Global.XPressEntryForms

    ''' <summary>The alarms, newest first; new alarms are added as they come, alarms updated (acknowledged) show grey.</summary>
    Public Class frmAlarms
        Inherits Ralvaria.Forms.frmRTLBase

        Private ReadOnly m_oApi As XPressEntry.IXPressEntryAPI
        Private ReadOnly m_lsv As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}

        Public Sub New(ByVal oApi As XPressEntry.IXPressEntryAPI, ByVal settings As XPressEntry.cSettingsVariables)
            m_oApi = oApi
            Text = "Alarms"
            Size = New Size(720, 420)
            For Each sCol In {"Time", "Description", If(String.IsNullOrEmpty(settings.NCDoor), "Door", settings.NCDoor), "Reader"}
                m_lsv.Columns.Add(sCol, 160)
            Next
            Controls.Add(m_lsv)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ApplyRTL()
            Dim sErr As String = ""
            ' No filter: every alarm (a filter of page size 0 lists none).
            For Each a In If(m_oApi.GetAlarms(Nothing, sErr), New List(Of AlarmActivityData)).OrderBy(Function(x) x.timestamp)
                ShowAlarm(a)
            Next
        End Sub

        Private Function ShowAlarm(ByVal a As AlarmActivityData) As ListViewItem
            Dim sKey As String = CStr(a.id)
            ' A known id reuses its row, so an update never adds a duplicate; a new alarm goes in
            ' at index 0.
            Dim item As ListViewItem = If(m_lsv.Items.ContainsKey(sKey), m_lsv.Items(sKey), m_lsv.Items.Insert(0, sKey, "", 0))
            ' The cells are cleared and then refilled, so a reused row ends up with the same
            ' columns as a new one.
            item.SubItems.Clear()
            item.Text = a.timestamp.ToString("g")
            item.SubItems.AddRange({a.description, a.door_name, a.reader_name})
            Return item
        End Function

        Public Sub AddAlarmsToList(ByVal alarmData As AlarmActivityData)
            If InvokeRequired Then BeginInvoke(Sub() AddAlarmsToList(alarmData)) Else ShowAlarm(alarmData)
        End Sub

        Public Sub AlarmUpdated(ByVal lst As List(Of AlarmActivityData))
            If InvokeRequired Then
                BeginInvoke(Sub() AlarmUpdated(lst))
                Exit Sub
            End If
            For Each a In lst
                ' ShowAlarm never resets the colour, so a row once updated stays grey, even if the
                ' alarm arrives again.
                ShowAlarm(a).ForeColor = Color.Gray
            Next
        End Sub
    End Class
End Namespace
