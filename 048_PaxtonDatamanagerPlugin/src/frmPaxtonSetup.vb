''' <summary>
''' Edits the Paxton connection options in a modal dialog and tests them against a live
''' PaxtonDataManager. ShowFrm hands the form a shallow clone of the caller's Hashtable and copies
''' it back only on OK. Load fills the controls from that clone and builds the test manager, which
''' supplies the door list. Every action that pushes settings (Load, Connect, Reload, OK) first
''' rebuilds the clone from the controls. Door choices travel as a comma-separated ID string in
''' txtDoorsToMonitor, kept in step with the checked list through a short timer.
''' </summary>
Public Class frmPaxtonSetup

    ''' <summary>
    ''' Working clone of the caller's options, which the form reads and writes; the caller's table
    ''' is untouched until OK.
    ''' </summary>
    Private m_htOptions As Hashtable
    Private m_dbConnInternal As Ralvaria.Utilities.cDb = Nothing
    ''' <summary>
    ''' While True, ItemCheck starts no timer, so checks set by code do not rewrite the door text.
    ''' </summary>
    Private m_bLoadingForm As Boolean = False
    ''' <summary>
    ''' Built once, from the options as loaded; later edits reach it only through SaveSettings.
    ''' </summary>
    Private m_testPaxton As PaxtonDataManager
    ''' <summary>
    ''' Keeps a reference to the one-shot timer so it is not collected before it fires.
    ''' </summary>
    Private m_tmrNotification As System.Threading.Timer

    Private Sub frmPaxtonSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        m_bLoadingForm = True
        ' Missing keys leave the designer values, except the three check boxes, which get explicit
        ' defaults.
        If m_htOptions.ContainsKey("address") Then
            txtAddress.Text = m_htOptions.Item("address")
        End If
        If m_htOptions.ContainsKey("port") Then
            nudPort.Value = m_htOptions.Item("port")
        End If
        If m_htOptions.ContainsKey("username") Then
            txtUserName.Text = m_htOptions.Item("username")
        End If
        If m_htOptions.ContainsKey("password") Then
            txtPassword.Text = m_htOptions.Item("password")
        End If
        If m_htOptions.ContainsKey("muster_only") Then
            chkMusterOnly.Checked = m_htOptions.Item("muster_only")
        Else
            chkMusterOnly.Checked = False
        End If
        If m_htOptions.ContainsKey("map_zones_to_door") Then
            chkMapZonesToDoor.Checked = m_htOptions.Item("map_zones_to_door")
        Else
            chkMapZonesToDoor.Checked = True
        End If
        If m_htOptions.ContainsKey("lookup_activities_as_query") Then
            chkLookupActivitiesAsQuery.Checked = m_htOptions.Item("lookup_activities_as_query")
        Else
            chkLookupActivitiesAsQuery.Checked = True
        End If

        ' The manager must exist before FillDoorsCombo, which returns early when it is Nothing.
        GetInternalDM()

        FillDoorsCombo(clbDoorsToMonitor, False)

        If m_htOptions.ContainsKey("doors_to_monitor") Then
            Dim sDoors As String = m_htOptions.Item("doors_to_monitor")

            txtDoorsToMonitor.Text = sDoors

            If Not String.IsNullOrEmpty(sDoors) Then
                ' For example, "3,7,,12" splits into "3", "7", "" and "12"; the empty piece is
                ' skipped and the other three are looked up.
                Dim sSplit() As String = sDoors.Split(New Char() {","})
                Dim sDoor As String
                For Each sDoor In sSplit
                    If Not String.IsNullOrEmpty(sDoor) AndAlso Not String.IsNullOrWhiteSpace(sDoor.Trim) Then
                        For iii As Integer = 0 To clbDoorsToMonitor.Items.Count - 1
                            ' IDs are compared with the untrimmed piece; an ID not in the list is
                            ' ignored, but it stays in the text box.
                            If CType(clbDoorsToMonitor.Items(iii), Ralvaria.Forms.ItemWithID).ID = sDoor Then
                                clbDoorsToMonitor.SetItemCheckState(iii, CheckState.Checked)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        End If

        ' This writes the form values into the form's copy of the caller's Hashtable; the caller's
        ' table receives them only when OK closes the dialog.
        CreateOrLoadTestConnect()

        m_bLoadingForm = False
    End Sub

    Public Function ShowFrm(ByRef htOptions As Hashtable, ByVal db As Ralvaria.Utilities.cDb) As DialogResult

        ' Because of the clone, Cancel or a closed dialog leaves the caller's table as it was.
        m_htOptions = If(htOptions Is Nothing, Nothing, CType(htOptions.Clone(), Hashtable))
        m_dbConnInternal = db

        Dim dr As DialogResult = Me.ShowDialog()

        If dr = System.Windows.Forms.DialogResult.OK Then
            ' ByRef lets a new table reach a caller that passed Nothing.
            If htOptions Is Nothing Then
                htOptions = m_htOptions
            Else
                ' Keys are only added or overwritten, never removed from the caller's table.
                For Each oKey As Object In m_htOptions.Keys
                    htOptions.Item(oKey) = m_htOptions.Item(oKey)
                Next
            End If
        End If

        Return dr
    End Function

    Private Sub clbDoorsToMonitor_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbDoorsToMonitor.ItemCheck
        If Not m_bLoadingForm Then
            ' ItemCheck fires before the item's state changes, so CheckedItems is read 20 ms
            ' later, when it holds the new state.
            m_tmrNotification = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf DelayEvaluateCheckedItemsMonitor), Nothing, 20, System.Threading.Timeout.Infinite)
        End If
    End Sub

    Public Delegate Sub DelayEvaluateCheckedItemsMonitorDelegate()
    Private Sub DelayEvaluateCheckedItemsMonitor()
        ' The timer callback runs on a pool thread, so it re-posts itself to the UI thread before
        ' touching controls.
        If Me.InvokeRequired Then
            Dim monitorDelegate As New DelayEvaluateCheckedItemsMonitorDelegate(AddressOf DelayEvaluateCheckedItemsMonitor)
            Me.BeginInvoke(monitorDelegate)
        Else
            Dim sText As String = ""
            For Each itm As Ralvaria.Forms.ItemWithID In clbDoorsToMonitor.CheckedItems
                sText = sText & itm.ID & ","
            Next
            ' With doors 3 and 12 checked the loop gives "3,12," and the trim gives "3,12"; with
            ' none checked the text is empty.
            sText = sText.TrimEnd(",")
            txtDoorsToMonitor.Text = sText
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when a manager already exists; settings changes go through SaveSettings
    ''' instead.
    ''' </summary>
    Private Sub GetInternalDM()
        If m_testPaxton Is Nothing Then
            m_testPaxton = New PaxtonDatamanagerPlugin.PaxtonDataManager
            m_testPaxton.SetSettings(m_htOptions, m_dbConnInternal)
        End If
    End Sub

    Private Sub CreateOrLoadTestConnect()

        GetInternalDM()

        SaveSettings()
    End Sub

    ''' <summary>
    ''' The rebuild must run first so the manager gets the current control values, not the last
    ''' saved ones.
    ''' </summary>
    Private Sub SaveSettings()
        BuildOptionsHashTable()
        m_testPaxton.SetSettings(m_htOptions, m_dbConnInternal)
    End Sub

    Private Sub BuildOptionsHashTable()
        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If

        m_htOptions.Item("address") = txtAddress.Text
        ' The port is stored as the control's Decimal value.
        m_htOptions.Item("port") = nudPort.Value
        m_htOptions.Item("username") = txtUserName.Text
        m_htOptions.Item("password") = txtPassword.Text
        ' The door list comes from the text box, not from the checked items, so it is only as
        ' current as the last timer run.
        m_htOptions.Item("doors_to_monitor") = txtDoorsToMonitor.Text
        m_htOptions.Item("muster_only") = chkMusterOnly.Checked
        m_htOptions.Item("map_zones_to_door") = chkMapZonesToDoor.Checked
        m_htOptions.Item("lookup_activities_as_query") = chkLookupActivitiesAsQuery.Checked
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click

        ' Settings from the controls are pushed before the test, so unsaved edits are what gets
        ' tested.
        CreateOrLoadTestConnect()
        Dim sError As String = ""
        If m_testPaxton.GetStatus(sError) Then
            txtResult.Text = "Successfully connected!"
        Else
            txtResult.Text = "Failed to connect: " & vbCrLf & sError
        End If
    End Sub

    Private Sub btnOkay_Click(sender As Object, e As EventArgs) Handles btnOkay.Click
        ' The final control values must reach the clone before ShowFrm copies it back.
        SaveSettings()

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The list is cleared first; if GetDoors returns Nothing it stays empty and the error goes to
    ''' txtResult.
    ''' </summary>
    Private Sub FillDoorsCombo(ByRef clb As System.Windows.Forms.CheckedListBox, bUseID As Boolean)

        Dim sError As String = ""

        If m_testPaxton IsNot Nothing Then
            clb.Items.Clear()
            Dim lstDoors As List(Of Ralvaria.Forms.ItemWithID) = m_testPaxton.GetDoors(sError)
            If lstDoors IsNot Nothing Then
                For Each dev As Ralvaria.Forms.ItemWithID In lstDoors
                    clb.Items.Add(dev)
                Next
            Else
                txtResult.Text = "Failed to get doors: " & sError
            End If
        End If
    End Sub

    Private Sub btnReloadDoorsToMonitor_Click(sender As Object, e As EventArgs) Handles btnReloadDoorsToMonitor.Click
        ' The flag stops the re-checks below from starting timers that would rewrite the text.
        m_bLoadingForm = True
        CreateOrLoadTestConnect()
        FillDoorsCombo(clbDoorsToMonitor, False)

        ' Checks are restored from the text box because filling the list cleared them.
        If Not String.IsNullOrEmpty(txtDoorsToMonitor.Text) Then
            Dim sSplit() As String = txtDoorsToMonitor.Text.Split(New Char() {","})
            Dim sDoor As String
            For Each sDoor In sSplit
                If Not String.IsNullOrEmpty(sDoor) AndAlso Not String.IsNullOrWhiteSpace(sDoor.Trim) Then
                    For iii As Integer = 0 To clbDoorsToMonitor.Items.Count - 1
                        If CType(clbDoorsToMonitor.Items(iii), Ralvaria.Forms.ItemWithID).ID = sDoor Then
                            clbDoorsToMonitor.SetItemCheckState(iii, CheckState.Checked)
                            Exit For
                        End If
                    Next
                End If
            Next
        End If
        m_bLoadingForm = False
    End Sub

    Private Sub btnAddUsers_Click(sender As Object, e As EventArgs) Handles btnAddUsers.Click
        ' Uses the settings as last pushed, so control edits made since Load, Connect or Reload
        ' are not applied.
        If m_testPaxton IsNot Nothing Then
            Dim sError As String = ""
            If m_testPaxton.AddUsers(sError) Then
                txtResult.Text = "Success!!!"
            Else
                txtResult.Text = "Failed: " & sError
            End If
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If m_testPaxton IsNot Nothing Then
            Dim sError As String = ""
            ' Like btnAddUsers_Click, this runs on the last pushed settings and does nothing
            ' before a manager exists.
            If m_testPaxton.UpdatePictures(sError) Then
                txtResult.Text = "Success!!!"
            Else
                txtResult.Text = "Failed: " & sError
            End If
        End If
    End Sub
End Class
