Imports Ralvaria.Models

Namespace Global.XPressEntryForms

    ''' <summary>
    ''' Who is in which zone: one tile per person, grouped by the zone they are in (zones marked outside are left out),
    ''' narrowed by a filter text, kept up to date from the server's activities and zone changes. Finish Muster asks
    ''' the window that holds it to finish the muster (FinishMusterClicked).
    ''' </summary>
    Public Class frmMuster
        Inherits Ralvaria.Forms.frmRTLBase

        Private ReadOnly m_oApi As XPressEntry.IXPressEntryAPI
        Private ReadOnly m_txtFilter As New TextBox With {.Dock = DockStyle.Top}
        Friend ReadOnly m_lsv As New ListView With {.Dock = DockStyle.Fill, .View = View.Tile}
        Private ReadOnly m_dicZones As New Dictionary(Of Integer, ZoneData)
        Friend ReadOnly m_btnFinish As New Button With {.Dock = DockStyle.Bottom, .Text = "Finish Muster", .Height = 32}

        Public Event FinishMusterClicked As EventHandler

        Public Sub New(ByVal oApi As XPressEntry.IXPressEntryAPI, ByVal settings As XPressEntry.cSettingsVariables)
            m_oApi = oApi
            Text = "Muster"
            Size = New Size(820, 520)
            Controls.Add(m_lsv)
            Controls.Add(m_txtFilter)
            Controls.Add(m_btnFinish)
            HandleSettingsChanged(settings)
            AddHandler m_txtFilter.TextChanged, Sub() FillFilteredMuster()
            AddHandler m_btnFinish.Click, Sub() RaiseEvent FinishMusterClicked(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The menu a tile shows on a right click.</summary>
        Public WriteOnly Property UserContextMenu As ContextMenuStrip
            Set(value As ContextMenuStrip)
                m_lsv.ContextMenuStrip = value
            End Set
        End Property

        ''' <summary>The person of the tile selected, or -1.</summary>
        Public ReadOnly Property SelectedUserID As Integer
            Get
                Return If(m_lsv.SelectedItems.Count > 0, CInt(m_lsv.SelectedItems(0).Name), -1)
            End Get
        End Property

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ApplyRTL()
            FillFilteredMuster()
        End Sub

        ''' <summary>Reloads the zones and, per zone, the people in it that match the filter.</summary>
        Public Sub FillFilteredMuster()
            Dim sErr As String = ""
            m_dicZones.Clear()
            m_lsv.BeginUpdate()
            m_lsv.Items.Clear()
            m_lsv.Groups.Clear()
            For Each z In If(m_oApi.GetZones(sErr), New List(Of ZoneData)).Where(Function(x) Not x.zone_outside)
                m_dicZones(z.id) = z
                m_lsv.Groups.Add(CStr(z.id), z.name)
                For Each u In If(m_oApi.GetZoneOccupants(New List(Of Integer) From {z.id}, m_txtFilter.Text, 0, sErr), New List(Of UserData))
                    MoveUser(u.id, u.last_name & ", " & u.first_name, z.id)
                Next
            Next
            m_lsv.EndUpdate()
            UpdateZoneOccupancies()
        End Sub

        ''' <summary>Each zone's header shows its name and how many people are in it.</summary>
        Public Sub UpdateZoneOccupancies()
            For Each g As ListViewGroup In m_lsv.Groups
                g.Header = m_dicZones(CInt(g.Name)).name & " (" & g.Items.Count & ")"
            Next
        End Sub

        ''' <summary>Puts the person's tile in the zone's group; a zone not shown takes the tile away.</summary>
        Private Function MoveUser(ByVal iUserID As Integer, ByVal sName As String, ByVal iZoneID As Integer) As Boolean
            Dim sKey As String = CStr(iUserID)
            Dim item As ListViewItem = If(m_lsv.Items.ContainsKey(sKey), m_lsv.Items(sKey), Nothing)
            If Not m_dicZones.ContainsKey(iZoneID) Then
                If item IsNot Nothing Then item.Remove()
                Return True
            End If
            If item Is Nothing Then
                If sName Is Nothing Then Return False
                item = m_lsv.Items.Add(sKey, sName, sKey)
            End If
            item.Group = m_lsv.Groups(CStr(iZoneID))
            Return True
        End Function

        ''' <summary>A granted activity moves its person to the activity's end zone.</summary>
        Public Sub HandleServerActivity(ByVal lst As List(Of ActivityData))
            For Each act In lst.Where(Function(a) a.user_id > 0)
                Dim ulz As New UserLastZoneData(act)
                If ulz.current_zone_timestamp.HasValue Then MoveUser(act.user_id, act.user_name, ulz.current_zone_id)
            Next
            UpdateZoneOccupancies()
        End Sub

        ''' <summary>Moves each person to their new zone; someone not yet shown makes the list reload.</summary>
        Public Sub UserZoneChangedHandler(ByVal lst As List(Of UserLastZoneData))
            If lst.Select(Function(u) MoveUser(u.id, Nothing, u.current_zone_id)).ToList().Contains(False) Then
                FillFilteredMuster()
            Else
                UpdateZoneOccupancies()
            End If
        End Sub

        Public Sub UnbindImageList()
            m_lsv.LargeImageList = Nothing
        End Sub

        ''' <summary>Tiles take the MusterTileSize setting and the shared client images.</summary>
        Public Sub HandleSettingsChanged(ByVal settings As XPressEntry.cSettingsVariables)
            If settings.MusterTileSize.Width > 0 AndAlso settings.MusterTileSize.Height > 0 Then m_lsv.TileSize = settings.MusterTileSize
            m_lsv.LargeImageList = cSharedClientHelpers.SharedClientImageList
        End Sub
    End Class
End Namespace
