' Lists the service's events by name, with start and end times, one row per event id in a sorted
' list. OnLoad fills the list once. HandleEventModified reloads a single event and replaces or
' removes its row.
Imports Ralvaria.Models

Namespace Global.XPressEntryForms

    ''' <summary>The events (name, start, end), kept up to date as the server reports an event changed or deleted.</summary>
    Public Class frmEvents
        Inherits Ralvaria.Forms.frmRTLBase

        Private ReadOnly m_oApi As XPressEntry.IXPressEntryAPI
        Private ReadOnly m_lsv As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .Sorting = SortOrder.Ascending}

        Public Sub New(ByVal oApi As XPressEntry.IXPressEntryAPI, ByVal settings As XPressEntry.cSettingsVariables)
            m_oApi = oApi
            Text = "Events"
            Size = New Size(640, 420)
            For Each sCol In {"Event", "Start", "End"}
                m_lsv.Columns.Add(sCol, 200)
            Next
            Controls.Add(m_lsv)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ApplyRTL()
            Dim sErr As String = ""
            ' A Nothing list from the service leaves the list empty.
            For Each ev In If(m_oApi.ListEvents("", False, False, sErr), New List(Of EventData))
                ShowEvent(ev)
            Next
        End Sub

        Private Sub ShowEvent(ByVal ev As EventData)
            Dim sKey As String = CStr(ev.id)
            ' The old row is removed rather than edited, so the sorted list places it again by its
            ' new name.
            If m_lsv.Items.ContainsKey(sKey) Then m_lsv.Items.RemoveByKey(sKey)
            m_lsv.Items.Add(sKey, ev.name, 0).SubItems.AddRange({ev.start_time.ToString("g"), ev.end_time.ToString("g")})
        End Sub

        ''' <summary>Reloads the event; one the server no longer holds (or holds deleted) leaves the list.</summary>
        Public Sub HandleEventModified(ByVal iEventID As Integer)
            Dim sErr As String = ""
            ' HandleEventModified changes the list with no thread switch, so it must be called on
            ' the window's thread.
            Dim ev As EventData = m_oApi.LoadEvent(iEventID, sErr)
            If ev Is Nothing OrElse Not String.IsNullOrEmpty(ev.deleted_at) Then
                m_lsv.Items.RemoveByKey(CStr(iEventID))
            Else
                ShowEvent(ev)
            End If
        End Sub
    End Class
End Namespace
