' Hosts each settings page as a borderless child form in one panel, linking each page to a tree
' node through its Tag and switching the shown page as the tree selection changes. Pages raise
' SetRecordDirty to mark unsaved edits. Selection changes and closing both go through DirtyCheck,
' which can save the edits, drop them or stop the move. Data manager pages are rebuilt from the
' program settings whenever the window becomes visible or the add/remove page asks for it. They
' are indexed by guid so that sync status reaches the right page, and the last few public methods
' only forward service events to the server page.
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities

''' <summary>
''' The settings window: a tree of settings pages on the left, the chosen page on the right. Reader
''' profile pages sit under the reader profile node; each data manager has its own page under the data
''' manager node. Save stores the page shown; leaving a changed page asks first.
''' </summary>
Public Class frmSettings1
    Inherits Ralvaria.Forms.frmRTLBase

    ''' <summary>Set by a page whose change needs the main window rebuilt once settings close.</summary>
    Public Shared bReloadFrmMain As Boolean = False
    ''' <summary>
    ''' When set before a save, SavePage stamps updated_at on every non-deleted reader profile and
    ''' then clears the flag; SavePage is the only code here that clears it.
    ''' </summary>
    Public bTouchAllReaderProfiles As Boolean = False
    ''' <summary>
    ''' True while the shown page holds unsaved edits; ShowPage resets it on every page switch, so
    ''' it only ever describes the current page.
    ''' </summary>
    Public m_bRecordDirty As Boolean = False
    Public ToolTip1 As New ToolTip
    Public trvSettings As New TreeView With {.Dock = DockStyle.Left, .Width = 240, .HideSelection = False}
    Private pnlPage As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
    Private WithEvents btnSave As New Button With {.Text = "Save", .Width = 100}
    Private WithEvents btnClose As New Button With {.Text = "Close", .Width = 100}
    ''' <summary>
    ''' The page now in pnlPage. SavePage picks how to save from its interface type, and it stays
    ''' Nothing until the first ShowPage.
    ''' </summary>
    Private m_frmShown As Form = Nothing
    ''' <summary>
    ''' Keyed by each data manager's dm_guid. LoadDataManagerPages disposes and refills it, and
    ''' SyncStatusChanged looks pages up in it.
    ''' </summary>
    Private m_dicDMPages As New Dictionary(Of Guid, frmSingleDataMgr)

    ''' <summary>
    ''' Each page form is created once with the window and reused. It joins pnlPage on first display
    ''' and is afterwards only hidden and shown.
    ''' </summary>
    Public m_frmGeneral As New frmGeneral
    Public m_frmSvrGeneral As New frmSvrGeneral
    Public m_frmServiceSettings As New frmServiceSettings
    Public m_frmDatabase As New frmDatabase
    Public m_frmLogging As New frmLogging(g_cXPEAPIServiceClient)
    Public m_frmClientSettings As New frmClientSettings
    Public m_frmNamingConventions As New frmNamingConventions
    Public m_frmBadges As New frmBadges
    Public m_frmRFIDs As New frmRFIDs
    Public m_frmAddEditDisplay As New frmAddEditDisplay
    Public m_frmAlerts As New frmAlerts
    Public m_frmEmailAlert As New frmEmailAlert
    Public m_frmMessageAlert As New frmMessageAlert
    Public m_frmMusterGeneral As New frmMusterGeneral
    Public m_frmQuestionSetup As New frmQuestionSetup
    Public m_frmCopyResx As New frmCopyResx
    Public m_frmDMAddRemove As New frmDMAddRemove
    Public m_frmDMSoftwareEventViewer As New frmDMSoftwareEventViewer
    Public m_frmReaderProfiles As New frmReaderProfiles
    Public m_frmRdGeneral As New frmRdGeneral
    Public m_frmRdAvailableFunctionalities As New frmRdAvailableFunctionalities
    Public m_frmRdrValidations As New frmRdrValidations
    Public m_frmRdBiometricSettings As New frmBiometricSettings
    Public m_frmRdMusters As New frmMusters
    Public m_frmRdBadgeSettings As New frmRdBadgeSettings
    Public m_frmRdCustomDisplay As New frmRdCustomDisplay
    Public m_frmRdKioskSettings As New frmRdKioskSettings
    Public m_frmRdPasswords As New frmRdPasswords
    Public m_frmRdSmartcardSettings As New frmRdSmartcardSettings
    Public m_frmRdVelocity As New frmRdVelocity
    Public m_frmRdVisitors As New frmRdVisitors
    Public m_frmReaderQuestions As New frmRdReaderQuestions
    Public m_frmRdDoors As New frmRdDoors
    Public m_frmRdValidationColors As New frmRdValidationColors
    Public m_frmPanicAlertSettings As New frmRdPanicAlertSettings
    Public m_frmRdLiveValidations As New frmRdLiveValidations

    Public ndGeneral, ndServer, ndReaderProfile, ndDataManagers As TreeNode
    Public ndRdReaderQuestions, ndRdVisitors, ndRdMusters, ndRdBiometricSettings, ndRdLiveValidation, ndRdSmartcardSettings As TreeNode

    Public Sub New()
        Text = "Settings"
        ClientSize = New Size(1100, 720)
        StartPosition = FormStartPosition.CenterParent
        ' Right-to-left flow puts Close, added first, at the far right with Save to its left.
        Dim flpButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
        flpButtons.Controls.AddRange(New Control() {btnClose, btnSave})
        ' WinForms docks the last-added control first, so the button strip takes the bottom, the
        ' tree the left, and the panel fills what remains; reordering these adds changes the
        ' layout.
        Controls.Add(pnlPage)
        Controls.Add(trvSettings)
        Controls.Add(flpButtons)

        ' The node names passed here are the keys ShowSpecificSettingsForm searches for; the
        ' second text is what the tree displays.
        ndGeneral = AddPage(trvSettings.Nodes, "ndGeneral", "General", m_frmGeneral)
        ndServer = AddPage(trvSettings.Nodes, "ndServer", "Server", m_frmSvrGeneral)
        AddPage(trvSettings.Nodes, "ndServiceSettings", "Handhelds", m_frmServiceSettings)
        AddPage(trvSettings.Nodes, "ndDatabase", "Database", m_frmDatabase)
        AddPage(trvSettings.Nodes, "ndLogging", "Logging", m_frmLogging)
        AddPage(trvSettings.Nodes, "ndClientSettings", "Client Settings", m_frmClientSettings)
        AddPage(trvSettings.Nodes, "ndNamingConventions", "Naming Conventions", m_frmNamingConventions)
        AddPage(trvSettings.Nodes, "ndBadges", "Badges", m_frmBadges)
        AddPage(trvSettings.Nodes, "ndRFIDs", "RFID", m_frmRFIDs)
        AddPage(trvSettings.Nodes, "ndAddEditDisplay", "Add/Edit Display", m_frmAddEditDisplay)
        Dim ndAlerts As TreeNode = AddPage(trvSettings.Nodes, "ndAlerts", "Alerts", m_frmAlerts)
        AddPage(ndAlerts.Nodes, "ndEmailAlert", "Email", m_frmEmailAlert)
        AddPage(ndAlerts.Nodes, "ndMessageAlert", "Messages", m_frmMessageAlert)
        AddPage(trvSettings.Nodes, "ndMusterGeneral", "Muster", m_frmMusterGeneral)
        AddPage(trvSettings.Nodes, "ndQuestionSetup", "Questions", m_frmQuestionSetup)
        AddPage(trvSettings.Nodes, "ndCopyResx", "Languages", m_frmCopyResx)
        ndDataManagers = AddPage(trvSettings.Nodes, "ndDataManagers", "Data Managers", m_frmDMAddRemove)
        AddPage(ndDataManagers.Nodes, "ndDMSoftwareEventViewer", "Software Events", m_frmDMSoftwareEventViewer)
        ndReaderProfile = AddPage(trvSettings.Nodes, "ndReaderProfile", "Reader Profiles", m_frmReaderProfiles)
        AddPage(ndReaderProfile.Nodes, "ndRdGeneral", "General", m_frmRdGeneral)
        AddPage(ndReaderProfile.Nodes, "ndRdAvailableFunctionalities", "Functionalities", m_frmRdAvailableFunctionalities)
        AddPage(ndReaderProfile.Nodes, "ndRdrValidations", "Validations", m_frmRdrValidations)
        AddPage(ndReaderProfile.Nodes, "ndRdValidationColors", "Validation Colors", m_frmRdValidationColors)
        AddPage(ndReaderProfile.Nodes, "ndRdBadgeSettings", "Badges", m_frmRdBadgeSettings)
        AddPage(ndReaderProfile.Nodes, "ndRdCustomDisplay", "Custom Display", m_frmRdCustomDisplay)
        AddPage(ndReaderProfile.Nodes, "ndRdKioskSettings", "Kiosk", m_frmRdKioskSettings)
        AddPage(ndReaderProfile.Nodes, "ndRdPasswords", "Passwords", m_frmRdPasswords)
        AddPage(ndReaderProfile.Nodes, "ndRdVelocity", "Velocity", m_frmRdVelocity)
        AddPage(ndReaderProfile.Nodes, "ndRdDoors", "Doors", m_frmRdDoors)
        AddPage(ndReaderProfile.Nodes, "ndRdPanicAlertSettings", "Panic Alerts", m_frmPanicAlertSettings)
        ndRdSmartcardSettings = AddPage(ndReaderProfile.Nodes, "ndRdSmartcardSettings", "Smartcards", m_frmRdSmartcardSettings)
        ndRdBiometricSettings = AddPage(ndReaderProfile.Nodes, "ndRdBiometricSettings", "Biometrics", m_frmRdBiometricSettings)
        ndRdMusters = AddPage(ndReaderProfile.Nodes, "ndRdMusters", "Musters", m_frmRdMusters)
        ndRdVisitors = AddPage(ndReaderProfile.Nodes, "ndRdVisitors", "Visitors", m_frmRdVisitors)
        ndRdReaderQuestions = AddPage(ndReaderProfile.Nodes, "ndRdReaderQuestions", "Questions", m_frmReaderQuestions)
        ndRdLiveValidation = AddPage(ndReaderProfile.Nodes, "ndRdLiveValidation", "Live Validation", m_frmRdLiveValidations)
        ' BeforeSelect can veto a selection change through DirtyCheck; only an accepted change
        ' reaches AfterSelect, which shows the page.
        AddHandler trvSettings.BeforeSelect, AddressOf trvSettings_BeforeSelect
        AddHandler trvSettings.AfterSelect, AddressOf trvSettings_AfterSelect
        ' The add/remove page can ask for the data manager pages to be rebuilt, and an add or
        ' remove restarts all data managers.
        AddHandler m_frmDMAddRemove.ReloadAllDataManagerSubForms, AddressOf LoadDataManagerPages
        AddHandler m_frmDMAddRemove.DataManagerAddedOrRemoved, AddressOf XPE_DataManagerRestartAll
    End Sub

    ''' <summary>
    ''' Creates the node keyed by sName, stores the form in its Tag, and turns the form into a
    ''' borderless child that fills its container. It also subscribes to the form's dirty event when
    ''' the form implements either settings interface. The node is returned so callers can nest
    ''' pages under it. The form is added to pnlPage later, by ShowPage.
    ''' </summary>
    Private Function AddPage(nodes As TreeNodeCollection, sName As String, sText As String, frm As Form) As TreeNode
        Dim nd As TreeNode = nodes.Add(sName, sText)
        nd.Tag = frm
        frm.TopLevel = False
        frm.FormBorderStyle = FormBorderStyle.None
        frm.Dock = DockStyle.Fill
        If TypeOf frm Is ISubSettingsForm Then AddHandler CType(frm, ISubSettingsForm).SetRecordDirty, AddressOf SetRecordDirty
        If TypeOf frm Is ISubReaderProfileSettings Then AddHandler CType(frm, ISubReaderProfileSettings).SetRecordDirty, AddressOf SetRecordDirty
        Return nd
    End Function

    Private Sub SetRecordDirty(bDirty As Boolean)
        m_bRecordDirty = bDirty
    End Sub

    Public Sub RecordIsNotDirty()
        m_bRecordDirty = False
    End Sub

    ''' <summary>
    ''' With unsaved changes, asks whether to save them: Yes saves, No drops them. True means the user
    ''' cancelled and the caller must stay where it is.
    ''' </summary>
    Public Function DirtyCheck() As Boolean
        ' With no edits there is nothing to ask, so the caller goes on.
        If Not m_bRecordDirty Then Return False
        ' Yes saves and returns False so the move proceeds; No clears the flag without saving;
        ' Cancel, or closing the box, returns True.
        Select Case MsgBox("Save the changes to these settings?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, Text)
            Case MsgBoxResult.Yes
                SavePage()
            Case MsgBoxResult.No
                m_bRecordDirty = False
            Case Else
                Return True
        End Select
        Return False
    End Function

    ''' <summary>Saves the page shown and hands the settings to the running service; a reader profile page saves through the reader profile page.</summary>
    Private Sub SavePage()
        ' Reader profile sub-pages are checked first because they save through the profile list
        ' page. This branch does not call XPE_XPESettingsUpdated.
        If TypeOf m_frmShown Is ISubReaderProfileSettings Then
            m_frmReaderProfiles.SaveData()
        ElseIf TypeOf m_frmShown Is ISubSettingsForm Then
            CType(m_frmShown, ISubSettingsForm).SaveData()
            XPE_XPESettingsUpdated()
            m_bRecordDirty = False
        End If
        ' Runs after either branch, and also when the shown page implements neither interface.
        If bTouchAllReaderProfiles Then
            modDatabase.ExecuteNonQuery("UPDATE reader_profiles SET updated_at=NOW() WHERE deleted_at IS NULL")
            bTouchAllReaderProfiles = False
        End If
    End Sub

    ''' <summary>
    ''' A node whose Tag holds no form is ignored. The previous page is hidden rather than removed,
    ''' and an ISubSettingsForm page has LoadData called each time it is shown, not only on first
    ''' display.
    ''' </summary>
    Private Sub ShowPage(nd As TreeNode)
        Dim frm As Form = TryCast(nd?.Tag, Form)
        If frm Is Nothing Then Return
        If m_frmShown IsNot Nothing AndAlso m_frmShown IsNot frm Then m_frmShown.Hide()
        If Not pnlPage.Controls.Contains(frm) Then pnlPage.Controls.Add(frm)
        m_frmShown = frm
        If TypeOf frm Is ISubSettingsForm Then CType(frm, ISubSettingsForm).LoadData()
        ' A reader profile page opened before the profile list: the list loads (and fills the pages) first.
        If TypeOf frm Is ISubReaderProfileSettings AndAlso m_frmReaderProfiles.getSelectedItem() Is Nothing Then m_frmReaderProfiles.LoadData()
        frm.Show()
        ' Cleared after loading so that any dirty event raised while filling the page does not
        ' count as a user edit.
        m_bRecordDirty = False
    End Sub

    Private Sub trvSettings_BeforeSelect(sender As Object, e As TreeViewCancelEventArgs)
        ' Cancelling keeps the old node selected, so AfterSelect does not fire and the unsaved
        ' page stays in view.
        If DirtyCheck() Then e.Cancel = True
    End Sub

    Private Sub trvSettings_AfterSelect(sender As Object, e As TreeViewEventArgs)
        ShowPage(e.Node)
    End Sub

    ''' <summary>Selects the page of the node named sNodeName, opening this window when it is closed.</summary>
    Public Sub ShowSpecificSettingsForm(sNodeName As String)
        ' Searches child nodes too. Keys are the names given to AddPage, for example
        ' "ndRdMusters", or "ndDM" followed by a guid for data manager pages. The first match
        ' wins, and an unknown name does nothing.
        Dim aFound As TreeNode() = trvSettings.Nodes.Find(sNodeName, True)
        If aFound.Length = 0 Then Return
        ' This selection still passes through BeforeSelect, so a dirty page can cancel it.
        trvSettings.SelectedNode = aFound(0)
        ' When the window is not shown, ShowDialog blocks until it closes. VisibleChanged then
        ' finds the node already selected and shows its page.
        If Not Visible Then ShowDialog()
    End Sub

    ''' <summary>One page per configured data manager, under the data manager node.</summary>
    Private Sub LoadDataManagerPages()
        ' Old pages are disposed before being dropped. Their nodes are then removed by scanning
        ' backwards so that RemoveAt does not shift indexes still to be visited. The Software
        ' Events node survives because its Tag is not a data manager page.
        For Each frm As frmSingleDataMgr In m_dicDMPages.Values
            frm.Dispose()
        Next
        m_dicDMPages.Clear()
        For i As Integer = ndDataManagers.Nodes.Count - 1 To 0 Step -1
            If TypeOf ndDataManagers.Nodes(i).Tag Is frmSingleDataMgr Then ndDataManagers.Nodes.RemoveAt(i)
        Next
        ' One database object is shared by all the new pages.
        Dim db As New cDb(modDatabase.g_sConn, cDb.GetDbConnNameType(modDatabase.g_iConnType))
        For Each ht As Hashtable In modXpressEntry.g_Settings.DataManagerSettingsList
            Dim frm As New frmSingleDataMgr(db, ht)
            AddHandler frm.EnableOrUpdateDataManager, AddressOf XPE_EnableOrUpdateDataManager
            ' Assigning by key instead of Add means a repeated dm_guid in the list replaces the
            ' earlier dictionary entry. Both entries still get a tree node.
            m_dicDMPages(CType(ht("dm_guid"), Guid)) = frm
            ' Keys such as "ndDM" plus the guid let ShowSpecificSettingsForm open a single data
            ' manager's page.
            AddPage(ndDataManagers.Nodes, "ndDM" & ht("dm_guid").ToString(), NullToString(ht("data_manager_name")), frm)
        Next
    End Sub

    ''' <summary>
    ''' Each time the window becomes visible it registers itself globally and rebuilds the data
    ''' manager pages. On first use it selects General, which is shown through AfterSelect;
    ''' otherwise it reshows the selected page so that page reloads.
    ''' </summary>
    Private Sub frmSettings1_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Not Visible Then Return
        g_frmSettingsReference = Me
        LoadDataManagerPages()
        If trvSettings.SelectedNode Is Nothing Then trvSettings.SelectedNode = ndGeneral Else ShowPage(trvSettings.SelectedNode)
    End Sub

    Private Sub frmSettings1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing is stopped when the user cancels the save prompt; only a completed close clears
        ' the global reference.
        If DirtyCheck() Then
            e.Cancel = True
        Else
            g_frmSettingsReference = Nothing
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        SavePage()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' This and the next two methods only pass service events on to the server page.
    ''' </summary>
    Public Sub SettingsChangedHandler(settings As XPressEntry.cSettingsVariables)
        m_frmSvrGeneral.SettingsChangedHandler(settings)
    End Sub

    Public Sub LetsEncryptLoggedEventHandler(sMsg As String, lvl As Logging.LOG_TYPE)
        m_frmSvrGeneral.LetsEncryptLoggedEventHandler(sMsg, lvl)
    End Sub

    Public Sub DisplayServiceState(oState As Integer, sErr As String)
        m_frmSvrGeneral.DisplayServiceState(oState, sErr)
    End Sub

    Public Sub SyncStatusChanged(DMGuid As Guid, st As Ralvaria.Models.modXPEModelDataTypes.SyncType, bRunning As Boolean, bupdate As Boolean)
        ' Status for a guid that has no page is dropped without error.
        If m_dicDMPages.ContainsKey(DMGuid) Then m_dicDMPages(DMGuid).SyncStatusChanged(st, bRunning, bupdate)
    End Sub
End Class
