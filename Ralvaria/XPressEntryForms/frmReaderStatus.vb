' Shows one row per handheld, keyed by reader id: name, door, online state, last sync, address,
' stream state and last location. OnLoad reads the door names and then the handhelds. After that,
' each notice handler updates only the cells it concerns through OnUI, so handlers may be called
' from any thread. m_dicDoors turns door ids into names, and m_dicReaders remembers each reader so
' that door renames and status notices can find their rows. Closing the window raises
' frmReaderStatusClosed.
Imports Ralvaria.Models

Namespace Global.XPressEntryForms

    ''' <summary>
    ''' A live list of the handhelds: door, online state, last sync, address, live stream and last location,
    ''' loaded from the service and kept up to date by the service's change notices.
    ''' </summary>
    Public Class frmReaderStatus
        Inherits Ralvaria.Forms.frmRTLBase

        Public Event frmReaderStatusClosed()

        Private ReadOnly m_oApi As XPressEntry.IXPressEntryAPI
        Private ReadOnly m_lsv As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .Sorting = SortOrder.Ascending}
        Private ReadOnly m_lbl As New Label With {.Dock = DockStyle.Bottom, .Height = 22, .TextAlign = ContentAlignment.MiddleLeft}
        ''' <summary>
        ''' Door id to name; filled before the handhelds in OnLoad so their door cells can be named.
        ''' </summary>
        Private ReadOnly m_dicDoors As New Dictionary(Of Integer, String)
        ''' <summary>
        ''' Last data per reader id; status notices for ids not held here are ignored.
        ''' </summary>
        Private ReadOnly m_dicReaders As New Dictionary(Of Integer, ReaderData)
        ''' <summary>
        ''' Cell index per column, matching the order in which New adds the columns.
        ''' </summary>
        Private Enum COL
            NAME = 0 : DOOR : ONLINE : LAST_SYNC : IP_ADDRESS : STREAM : LOCATION
        End Enum

        Public Sub New(ByVal oApi As XPressEntry.IXPressEntryAPI, ByVal settings As XPressEntry.cSettingsVariables)
            m_oApi = oApi
            Text = "Handheld Status"
            Size = New Size(820, 420)
            For Each sCol In {"Handheld", If(String.IsNullOrEmpty(settings.NCDoor), "Door", settings.NCDoor), "Online", "Last Sync", "IP Address", "Stream", "Location"}
                m_lsv.Columns.Add(sCol, 110)
            Next
            Controls.Add(m_lsv)
            Controls.Add(m_lbl)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ApplyRTL()
            Dim sErr As String = ""
            Try
                ' Doors are read first, so ReaderChanged finds their names.
                For Each d In If(m_oApi.GetAllDoors(sErr), New List(Of DoorData))
                    m_dicDoors(d.id) = d.name
                Next
                For Each r In If(m_oApi.GetAllHandhelds(sErr), New List(Of ReaderData))
                    ' On the window's thread, OnUI runs each change at once.
                    ReaderChanged(r)
                Next
            Catch ex As Exception
                ' A throw from the service ends loading, and rows already added stay.
                sErr = ex.Message
            End Try
            ' sErr holds whichever error was set last, from either call or the exception.
            If sErr <> "" Then m_lbl.Text = sErr
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            MyBase.OnFormClosed(e)
            RaiseEvent frmReaderStatusClosed()
        End Sub

        ''' <summary>Runs a change on the window's thread: notices arrive on the service's threads.</summary>
        Private Sub OnUI(ByVal a As Action)
            If IsDisposed Then Exit Sub
            If InvokeRequired Then BeginInvoke(a) Else a()
        End Sub

        ''' <summary>
        ''' Creates the row with an empty cell per column on first use, so any notice can set any
        ''' cell even before the reader's data arrives.
        ''' </summary>
        Private Function RowOf(ByVal iReaderID As Integer) As ListViewItem
            Dim sKey As String = CStr(iReaderID)
            If Not m_lsv.Items.ContainsKey(sKey) Then
                Dim item = m_lsv.Items.Add(sKey, "", 0)
                For i As Integer = 1 To m_lsv.Columns.Count - 1
                    item.SubItems.Add("")
                Next
            End If
            Return m_lsv.Items(sKey)
        End Function

        Public Sub ReaderChanged(ByVal r As ReaderData)
            OnUI(Sub()
                     m_dicReaders(r.id) = r
                     Dim item = RowOf(r.id)
                     item.SubItems(COL.NAME).Text = r.name
                     item.SubItems(COL.DOOR).Text = If(m_dicDoors.ContainsKey(r.door_id), m_dicDoors(r.door_id), "")
                     If r.reader_status IsNot Nothing Then ShowStatus(item, r.reader_status)
                 End Sub)
        End Sub

        Private Sub ShowStatus(ByVal item As ListViewItem, ByVal st As ReaderStatusData)
            item.SubItems(COL.ONLINE).Text = If(st.is_online, "Yes", "No")
            ' Left empty when the handheld has never synced.
            item.SubItems(COL.LAST_SYNC).Text = If(st.last_synced_at.HasValue, st.last_synced_at.Value.ToLocalTime().ToString("g"), "")
            item.SubItems(COL.IP_ADDRESS).Text = st.last_ip_address
            ' Offline rows are drawn grey.
            item.ForeColor = If(st.is_online, SystemColors.WindowText, Color.Gray)
        End Sub

        ''' <summary>Each status belongs to the reader of the same id.</summary>
        Public Sub ReaderStatusChanged(ByVal lst As List(Of ReaderStatusData))
            OnUI(Sub()
                     For Each st In lst.Where(Function(s) m_dicReaders.ContainsKey(s.id))
                         ShowStatus(RowOf(st.id), st)
                     Next
                 End Sub)
        End Sub

        Public Sub DoorChanged(ByVal d As DoorData)
            OnUI(Sub()
                     m_dicDoors(d.id) = d.name
                     ' Only readers on this door get the new name; rows of other doors keep
                     ' theirs.
                     For Each r In m_dicReaders.Values.Where(Function(x) x.door_id = d.id)
                         RowOf(r.id).SubItems(COL.DOOR).Text = d.name
                     Next
                 End Sub)
        End Sub

        Public Sub ReaderSetupReceived(ByVal r As ReaderData)
            ReaderChanged(r)
            ' The row update and the label text are queued separately, with the row first.
            OnUI(Sub() m_lbl.Text = "Setup received from " & r.name & " at " & Now.ToString("T"))
        End Sub

        Public Sub ReaderStreamConnected(ByVal r As ReaderData)
            OnUI(Sub() RowOf(r.id).SubItems(COL.STREAM).Text = "Connected")
        End Sub

        Public Sub ReaderStreamDisconnected(ByVal r As ReaderData)
            OnUI(Sub() RowOf(r.id).SubItems(COL.STREAM).Text = "Disconnected")
        End Sub

        Public Sub ReaderLocationUpdated(ByVal rLoc As ReaderLocationData)
            ' The coordinate text is followed by the report time in local time.
            OnUI(Sub() RowOf(rLoc.reader_id).SubItems(COL.LOCATION).Text = rLoc.location_lat_lng & " (" & rLoc.timestamp.ToLocalTime().ToString("g") & ")")
        End Sub

        Public Sub UpdateServiceStatus(ByVal bOK As Boolean, ByVal sMsg As String)
            OnUI(Sub()
                     m_lbl.Text = sMsg
                     ' A failed service state shows in red.
                     m_lbl.ForeColor = If(bOK, SystemColors.ControlText, Color.Red)
                 End Sub)
        End Sub
    End Class
End Namespace
