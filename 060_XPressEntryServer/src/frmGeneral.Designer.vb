<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGeneral
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGeneral))
        Me.grpGeneral = New System.Windows.Forms.GroupBox()
        Me.chkShowBadgeNumbersInOccupancyAndMuster = New System.Windows.Forms.CheckBox()
        Me.chkUpdateUserZoneOnVerification = New System.Windows.Forms.CheckBox()
        Me.txtTimestampDisplayFormat = New System.Windows.Forms.TextBox()
        Me.chkMainAppFunction = New System.Windows.Forms.CheckedListBox()
        Me.lblTimestampFormat = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.nudAutoExitCheckInterval = New System.Windows.Forms.NumericUpDown()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label51 = New System.Windows.Forms.Label()
        Me.txtAutoExituser = New System.Windows.Forms.TextBox()
        Me.chkAutoExitWithoutBadgeActivity = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cboCameraSettingsToUse = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboCameraToUse = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label161 = New System.Windows.Forms.Label()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.pnlHighlightEntrants = New System.Windows.Forms.Panel()
        Me.lblOccupantHighlight_3 = New System.Windows.Forms.Label()
        Me.lblOccupantHighlight_2 = New System.Windows.Forms.Label()
        Me.lblOccupantHighlight_1 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.numOccupantHighlight_3 = New System.Windows.Forms.NumericUpDown()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.numOccupantHighlight_2 = New System.Windows.Forms.NumericUpDown()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.numOccupantHighlight_1 = New System.Windows.Forms.NumericUpDown()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Panel11 = New System.Windows.Forms.Panel()
        Me.chkHighlightOccupants = New System.Windows.Forms.CheckBox()
        Me.Label162 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.btnPictures = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.nudThumbnailQuality = New System.Windows.Forms.NumericUpDown()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.nudThumbnailSize = New System.Windows.Forms.NumericUpDown()
        Me.nudTileImageH = New System.Windows.Forms.NumericUpDown()
        Me.btnDefaultOccupancyTileSize = New System.Windows.Forms.Button()
        Me.nudTileImageW = New System.Windows.Forms.NumericUpDown()
        Me.nudOccupancyTileW = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudOccupancyTileH = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnDefaultTileImageSize = New System.Windows.Forms.Button()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnDefaultMusterTileSize = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.nudMusterTileW = New System.Windows.Forms.NumericUpDown()
        Me.nudMusterTileH = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkEnableUserAccessCountReset = New System.Windows.Forms.CheckBox()
        Me.cboUserAccessCountResetTimeAmPm = New System.Windows.Forms.ComboBox()
        Me.nudUserAccessCountResetTime = New System.Windows.Forms.NumericUpDown()
        Me.lblUserAccessCountResetTime = New System.Windows.Forms.Label()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.nudPasswordExpirationDays = New System.Windows.Forms.NumericUpDown()
        Me.lblPasswordExpirationDays = New System.Windows.Forms.Label()
        Me.chkEnforceStrictPassword = New System.Windows.Forms.CheckBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.grpGeneral.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.nudAutoExitCheckInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.pnlHighlightEntrants.SuspendLayout()
        CType(Me.numOccupantHighlight_3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numOccupantHighlight_2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numOccupantHighlight_1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel11.SuspendLayout()
        CType(Me.nudThumbnailQuality, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudThumbnailSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudTileImageH, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudTileImageW, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudOccupancyTileW, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudOccupancyTileH, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMusterTileW, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMusterTileH, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox4.SuspendLayout()
        CType(Me.nudUserAccessCountResetTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPasswordExpirationDays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpGeneral
        '
        Me.grpGeneral.Controls.Add(Me.chkShowBadgeNumbersInOccupancyAndMuster)
        Me.grpGeneral.Controls.Add(Me.chkUpdateUserZoneOnVerification)
        Me.grpGeneral.Controls.Add(Me.txtTimestampDisplayFormat)
        Me.grpGeneral.Controls.Add(Me.chkMainAppFunction)
        Me.grpGeneral.Controls.Add(Me.lblTimestampFormat)
        Me.grpGeneral.Controls.Add(Me.Label9)
        resources.ApplyResources(Me.grpGeneral, "grpGeneral")
        Me.grpGeneral.Name = "grpGeneral"
        Me.grpGeneral.TabStop = False
        '
        'chkShowBadgeNumbersInOccupancyAndMuster
        '
        resources.ApplyResources(Me.chkShowBadgeNumbersInOccupancyAndMuster, "chkShowBadgeNumbersInOccupancyAndMuster")
        Me.chkShowBadgeNumbersInOccupancyAndMuster.Name = "chkShowBadgeNumbersInOccupancyAndMuster"
        Me.chkShowBadgeNumbersInOccupancyAndMuster.UseVisualStyleBackColor = True
        '
        'chkUpdateUserZoneOnVerification
        '
        resources.ApplyResources(Me.chkUpdateUserZoneOnVerification, "chkUpdateUserZoneOnVerification")
        Me.chkUpdateUserZoneOnVerification.Name = "chkUpdateUserZoneOnVerification"
        Me.chkUpdateUserZoneOnVerification.UseVisualStyleBackColor = True
        '
        'txtTimestampDisplayFormat
        '
        resources.ApplyResources(Me.txtTimestampDisplayFormat, "txtTimestampDisplayFormat")
        Me.txtTimestampDisplayFormat.Name = "txtTimestampDisplayFormat"
        '
        'chkMainAppFunction
        '
        Me.chkMainAppFunction.AllowDrop = True
        Me.chkMainAppFunction.BackColor = System.Drawing.SystemColors.Control
        Me.chkMainAppFunction.CheckOnClick = True
        Me.chkMainAppFunction.FormattingEnabled = True
        Me.chkMainAppFunction.Items.AddRange(New Object() {resources.GetString("chkMainAppFunction.Items"), resources.GetString("chkMainAppFunction.Items1"), resources.GetString("chkMainAppFunction.Items2"), resources.GetString("chkMainAppFunction.Items3"), resources.GetString("chkMainAppFunction.Items4")})
        resources.ApplyResources(Me.chkMainAppFunction, "chkMainAppFunction")
        Me.chkMainAppFunction.Name = "chkMainAppFunction"
        Me.chkMainAppFunction.SelectionMode = System.Windows.Forms.SelectionMode.None
        '
        'lblTimestampFormat
        '
        resources.ApplyResources(Me.lblTimestampFormat, "lblTimestampFormat")
        Me.lblTimestampFormat.Name = "lblTimestampFormat"
        '
        'Label9
        '
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Name = "Label9"
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.grpGeneral)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox3)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox1)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox2)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox4)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox5)
        resources.ApplyResources(Me.FlowLayoutPanel1, "FlowLayoutPanel1")
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.nudAutoExitCheckInterval)
        Me.GroupBox3.Controls.Add(Me.Label11)
        Me.GroupBox3.Controls.Add(Me.Label51)
        Me.GroupBox3.Controls.Add(Me.txtAutoExituser)
        Me.GroupBox3.Controls.Add(Me.chkAutoExitWithoutBadgeActivity)
        resources.ApplyResources(Me.GroupBox3, "GroupBox3")
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.TabStop = False
        '
        'nudAutoExitCheckInterval
        '
        resources.ApplyResources(Me.nudAutoExitCheckInterval, "nudAutoExitCheckInterval")
        Me.nudAutoExitCheckInterval.Maximum = New Decimal(New Integer() {65555, 0, 0, 0})
        Me.nudAutoExitCheckInterval.Name = "nudAutoExitCheckInterval"
        '
        'Label11
        '
        resources.ApplyResources(Me.Label11, "Label11")
        Me.Label11.Name = "Label11"
        '
        'Label51
        '
        resources.ApplyResources(Me.Label51, "Label51")
        Me.Label51.Name = "Label51"
        '
        'txtAutoExituser
        '
        resources.ApplyResources(Me.txtAutoExituser, "txtAutoExituser")
        Me.txtAutoExituser.Name = "txtAutoExituser"
        '
        'chkAutoExitWithoutBadgeActivity
        '
        resources.ApplyResources(Me.chkAutoExitWithoutBadgeActivity, "chkAutoExitWithoutBadgeActivity")
        Me.chkAutoExitWithoutBadgeActivity.Name = "chkAutoExitWithoutBadgeActivity"
        Me.chkAutoExitWithoutBadgeActivity.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cboCameraSettingsToUse)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.cboCameraToUse)
        Me.GroupBox1.Controls.Add(Me.Label3)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'cboCameraSettingsToUse
        '
        Me.cboCameraSettingsToUse.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCameraSettingsToUse.FormattingEnabled = True
        resources.ApplyResources(Me.cboCameraSettingsToUse, "cboCameraSettingsToUse")
        Me.cboCameraSettingsToUse.Name = "cboCameraSettingsToUse"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'cboCameraToUse
        '
        Me.cboCameraToUse.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCameraToUse.FormattingEnabled = True
        resources.ApplyResources(Me.cboCameraToUse, "cboCameraToUse")
        Me.cboCameraToUse.Name = "cboCameraToUse"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label161)
        Me.GroupBox2.Controls.Add(Me.Panel7)
        Me.GroupBox2.Controls.Add(Me.Label162)
        Me.GroupBox2.Controls.Add(Me.Label16)
        Me.GroupBox2.Controls.Add(Me.btnPictures)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.nudThumbnailQuality)
        Me.GroupBox2.Controls.Add(Me.Label17)
        Me.GroupBox2.Controls.Add(Me.nudThumbnailSize)
        Me.GroupBox2.Controls.Add(Me.nudTileImageH)
        Me.GroupBox2.Controls.Add(Me.btnDefaultOccupancyTileSize)
        Me.GroupBox2.Controls.Add(Me.nudTileImageW)
        Me.GroupBox2.Controls.Add(Me.nudOccupancyTileW)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.nudOccupancyTileH)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.btnDefaultTileImageSize)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.btnDefaultMusterTileSize)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.nudMusterTileW)
        Me.GroupBox2.Controls.Add(Me.nudMusterTileH)
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'Label161
        '
        resources.ApplyResources(Me.Label161, "Label161")
        Me.Label161.Name = "Label161"
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.pnlHighlightEntrants)
        Me.Panel7.Controls.Add(Me.Panel11)
        resources.ApplyResources(Me.Panel7, "Panel7")
        Me.Panel7.Name = "Panel7"
        '
        'pnlHighlightEntrants
        '
        Me.pnlHighlightEntrants.Controls.Add(Me.lblOccupantHighlight_3)
        Me.pnlHighlightEntrants.Controls.Add(Me.lblOccupantHighlight_2)
        Me.pnlHighlightEntrants.Controls.Add(Me.lblOccupantHighlight_1)
        Me.pnlHighlightEntrants.Controls.Add(Me.Label15)
        Me.pnlHighlightEntrants.Controls.Add(Me.numOccupantHighlight_3)
        Me.pnlHighlightEntrants.Controls.Add(Me.Label28)
        Me.pnlHighlightEntrants.Controls.Add(Me.numOccupantHighlight_2)
        Me.pnlHighlightEntrants.Controls.Add(Me.Label27)
        Me.pnlHighlightEntrants.Controls.Add(Me.numOccupantHighlight_1)
        Me.pnlHighlightEntrants.Controls.Add(Me.Label26)
        Me.pnlHighlightEntrants.Controls.Add(Me.Label25)
        Me.pnlHighlightEntrants.Controls.Add(Me.Label23)
        Me.pnlHighlightEntrants.Controls.Add(Me.Label21)
        Me.pnlHighlightEntrants.Controls.Add(Me.Label20)
        resources.ApplyResources(Me.pnlHighlightEntrants, "pnlHighlightEntrants")
        Me.pnlHighlightEntrants.Name = "pnlHighlightEntrants"
        '
        'lblOccupantHighlight_3
        '
        Me.lblOccupantHighlight_3.BackColor = System.Drawing.Color.Coral
        Me.lblOccupantHighlight_3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.lblOccupantHighlight_3, "lblOccupantHighlight_3")
        Me.lblOccupantHighlight_3.Name = "lblOccupantHighlight_3"
        '
        'lblOccupantHighlight_2
        '
        Me.lblOccupantHighlight_2.BackColor = System.Drawing.Color.NavajoWhite
        Me.lblOccupantHighlight_2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.lblOccupantHighlight_2, "lblOccupantHighlight_2")
        Me.lblOccupantHighlight_2.Name = "lblOccupantHighlight_2"
        '
        'lblOccupantHighlight_1
        '
        Me.lblOccupantHighlight_1.BackColor = System.Drawing.Color.LightYellow
        Me.lblOccupantHighlight_1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.lblOccupantHighlight_1, "lblOccupantHighlight_1")
        Me.lblOccupantHighlight_1.Name = "lblOccupantHighlight_1"
        '
        'Label15
        '
        Me.Label15.BackColor = System.Drawing.Color.White
        Me.Label15.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.Label15, "Label15")
        Me.Label15.Name = "Label15"
        '
        'numOccupantHighlight_3
        '
        resources.ApplyResources(Me.numOccupantHighlight_3, "numOccupantHighlight_3")
        Me.numOccupantHighlight_3.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.numOccupantHighlight_3.Name = "numOccupantHighlight_3"
        Me.numOccupantHighlight_3.Value = New Decimal(New Integer() {12, 0, 0, 0})
        '
        'Label28
        '
        resources.ApplyResources(Me.Label28, "Label28")
        Me.Label28.Name = "Label28"
        '
        'numOccupantHighlight_2
        '
        resources.ApplyResources(Me.numOccupantHighlight_2, "numOccupantHighlight_2")
        Me.numOccupantHighlight_2.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.numOccupantHighlight_2.Name = "numOccupantHighlight_2"
        Me.numOccupantHighlight_2.Value = New Decimal(New Integer() {8, 0, 0, 0})
        '
        'Label27
        '
        resources.ApplyResources(Me.Label27, "Label27")
        Me.Label27.Name = "Label27"
        '
        'numOccupantHighlight_1
        '
        resources.ApplyResources(Me.numOccupantHighlight_1, "numOccupantHighlight_1")
        Me.numOccupantHighlight_1.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.numOccupantHighlight_1.Name = "numOccupantHighlight_1"
        Me.numOccupantHighlight_1.Value = New Decimal(New Integer() {4, 0, 0, 0})
        '
        'Label26
        '
        resources.ApplyResources(Me.Label26, "Label26")
        Me.Label26.Name = "Label26"
        '
        'Label25
        '
        resources.ApplyResources(Me.Label25, "Label25")
        Me.Label25.Name = "Label25"
        '
        'Label23
        '
        resources.ApplyResources(Me.Label23, "Label23")
        Me.Label23.Name = "Label23"
        '
        'Label21
        '
        resources.ApplyResources(Me.Label21, "Label21")
        Me.Label21.Name = "Label21"
        '
        'Label20
        '
        resources.ApplyResources(Me.Label20, "Label20")
        Me.Label20.Name = "Label20"
        '
        'Panel11
        '
        Me.Panel11.Controls.Add(Me.chkHighlightOccupants)
        resources.ApplyResources(Me.Panel11, "Panel11")
        Me.Panel11.Name = "Panel11"
        '
        'chkHighlightOccupants
        '
        resources.ApplyResources(Me.chkHighlightOccupants, "chkHighlightOccupants")
        Me.chkHighlightOccupants.Name = "chkHighlightOccupants"
        Me.chkHighlightOccupants.UseVisualStyleBackColor = True
        '
        'Label162
        '
        resources.ApplyResources(Me.Label162, "Label162")
        Me.Label162.Name = "Label162"
        '
        'Label16
        '
        resources.ApplyResources(Me.Label16, "Label16")
        Me.Label16.Name = "Label16"
        '
        'btnPictures
        '
        Me.btnPictures.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnPictures, "btnPictures")
        Me.btnPictures.Name = "btnPictures"
        Me.btnPictures.UseVisualStyleBackColor = False
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'nudThumbnailQuality
        '
        Me.nudThumbnailQuality.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        resources.ApplyResources(Me.nudThumbnailQuality, "nudThumbnailQuality")
        Me.nudThumbnailQuality.Minimum = New Decimal(New Integer() {40, 0, 0, 0})
        Me.nudThumbnailQuality.Name = "nudThumbnailQuality"
        Me.nudThumbnailQuality.Value = New Decimal(New Integer() {40, 0, 0, 0})
        '
        'Label17
        '
        resources.ApplyResources(Me.Label17, "Label17")
        Me.Label17.Name = "Label17"
        '
        'nudThumbnailSize
        '
        Me.nudThumbnailSize.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        resources.ApplyResources(Me.nudThumbnailSize, "nudThumbnailSize")
        Me.nudThumbnailSize.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudThumbnailSize.Minimum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudThumbnailSize.Name = "nudThumbnailSize"
        Me.nudThumbnailSize.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'nudTileImageH
        '
        Me.nudTileImageH.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        resources.ApplyResources(Me.nudTileImageH, "nudTileImageH")
        Me.nudTileImageH.Maximum = New Decimal(New Integer() {256, 0, 0, 0})
        Me.nudTileImageH.Minimum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudTileImageH.Name = "nudTileImageH"
        Me.nudTileImageH.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'btnDefaultOccupancyTileSize
        '
        Me.btnDefaultOccupancyTileSize.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnDefaultOccupancyTileSize, "btnDefaultOccupancyTileSize")
        Me.btnDefaultOccupancyTileSize.Name = "btnDefaultOccupancyTileSize"
        Me.btnDefaultOccupancyTileSize.UseVisualStyleBackColor = False
        '
        'nudTileImageW
        '
        Me.nudTileImageW.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        resources.ApplyResources(Me.nudTileImageW, "nudTileImageW")
        Me.nudTileImageW.Maximum = New Decimal(New Integer() {256, 0, 0, 0})
        Me.nudTileImageW.Minimum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudTileImageW.Name = "nudTileImageW"
        Me.nudTileImageW.Value = New Decimal(New Integer() {40, 0, 0, 0})
        '
        'nudOccupancyTileW
        '
        Me.nudOccupancyTileW.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        resources.ApplyResources(Me.nudOccupancyTileW, "nudOccupancyTileW")
        Me.nudOccupancyTileW.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudOccupancyTileW.Minimum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudOccupancyTileW.Name = "nudOccupancyTileW"
        Me.nudOccupancyTileW.Value = New Decimal(New Integer() {40, 0, 0, 0})
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'nudOccupancyTileH
        '
        Me.nudOccupancyTileH.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        resources.ApplyResources(Me.nudOccupancyTileH, "nudOccupancyTileH")
        Me.nudOccupancyTileH.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudOccupancyTileH.Minimum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudOccupancyTileH.Name = "nudOccupancyTileH"
        Me.nudOccupancyTileH.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'Label10
        '
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.Name = "Label10"
        '
        'btnDefaultTileImageSize
        '
        Me.btnDefaultTileImageSize.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnDefaultTileImageSize, "btnDefaultTileImageSize")
        Me.btnDefaultTileImageSize.Name = "btnDefaultTileImageSize"
        Me.btnDefaultTileImageSize.UseVisualStyleBackColor = False
        '
        'Label12
        '
        resources.ApplyResources(Me.Label12, "Label12")
        Me.Label12.Name = "Label12"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'btnDefaultMusterTileSize
        '
        Me.btnDefaultMusterTileSize.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnDefaultMusterTileSize, "btnDefaultMusterTileSize")
        Me.btnDefaultMusterTileSize.Name = "btnDefaultMusterTileSize"
        Me.btnDefaultMusterTileSize.UseVisualStyleBackColor = False
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'nudMusterTileW
        '
        Me.nudMusterTileW.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        resources.ApplyResources(Me.nudMusterTileW, "nudMusterTileW")
        Me.nudMusterTileW.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudMusterTileW.Minimum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudMusterTileW.Name = "nudMusterTileW"
        Me.nudMusterTileW.Value = New Decimal(New Integer() {40, 0, 0, 0})
        '
        'nudMusterTileH
        '
        Me.nudMusterTileH.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        resources.ApplyResources(Me.nudMusterTileH, "nudMusterTileH")
        Me.nudMusterTileH.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudMusterTileH.Minimum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudMusterTileH.Name = "nudMusterTileH"
        Me.nudMusterTileH.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkEnableUserAccessCountReset)
        Me.GroupBox4.Controls.Add(Me.cboUserAccessCountResetTimeAmPm)
        Me.GroupBox4.Controls.Add(Me.nudUserAccessCountResetTime)
        Me.GroupBox4.Controls.Add(Me.lblUserAccessCountResetTime)
        resources.ApplyResources(Me.GroupBox4, "GroupBox4")
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.TabStop = False
        '
        'chkEnableUserAccessCountReset
        '
        resources.ApplyResources(Me.chkEnableUserAccessCountReset, "chkEnableUserAccessCountReset")
        Me.chkEnableUserAccessCountReset.Name = "chkEnableUserAccessCountReset"
        Me.chkEnableUserAccessCountReset.UseVisualStyleBackColor = True
        '
        'cboUserAccessCountResetTimeAmPm
        '
        Me.cboUserAccessCountResetTimeAmPm.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboUserAccessCountResetTimeAmPm, "cboUserAccessCountResetTimeAmPm")
        Me.cboUserAccessCountResetTimeAmPm.FormattingEnabled = True
        Me.cboUserAccessCountResetTimeAmPm.Items.AddRange(New Object() {resources.GetString("cboUserAccessCountResetTimeAmPm.Items"), resources.GetString("cboUserAccessCountResetTimeAmPm.Items1")})
        Me.cboUserAccessCountResetTimeAmPm.Name = "cboUserAccessCountResetTimeAmPm"
        '
        'nudUserAccessCountResetTime
        '
        resources.ApplyResources(Me.nudUserAccessCountResetTime, "nudUserAccessCountResetTime")
        Me.nudUserAccessCountResetTime.Maximum = New Decimal(New Integer() {12, 0, 0, 0})
        Me.nudUserAccessCountResetTime.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudUserAccessCountResetTime.Name = "nudUserAccessCountResetTime"
        Me.nudUserAccessCountResetTime.Value = New Decimal(New Integer() {12, 0, 0, 0})
        '
        'lblUserAccessCountResetTime
        '
        resources.ApplyResources(Me.lblUserAccessCountResetTime, "lblUserAccessCountResetTime")
        Me.lblUserAccessCountResetTime.Name = "lblUserAccessCountResetTime"
        '
        'nudPasswordExpirationDays
        '
        resources.ApplyResources(Me.nudPasswordExpirationDays, "nudPasswordExpirationDays")
        Me.nudPasswordExpirationDays.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudPasswordExpirationDays.Name = "nudPasswordExpirationDays"
        '
        'lblPasswordExpirationDays
        '
        resources.ApplyResources(Me.lblPasswordExpirationDays, "lblPasswordExpirationDays")
        Me.lblPasswordExpirationDays.Name = "lblPasswordExpirationDays"
        '
        'chkEnforceStrictPassword
        '
        resources.ApplyResources(Me.chkEnforceStrictPassword, "chkEnforceStrictPassword")
        Me.chkEnforceStrictPassword.Checked = True
        Me.chkEnforceStrictPassword.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnforceStrictPassword.Name = "chkEnforceStrictPassword"
        Me.chkEnforceStrictPassword.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.lblPasswordExpirationDays)
        Me.GroupBox5.Controls.Add(Me.nudPasswordExpirationDays)
        Me.GroupBox5.Controls.Add(Me.chkEnforceStrictPassword)
        resources.ApplyResources(Me.GroupBox5, "GroupBox5")
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.TabStop = False
        '
        'frmGeneral
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmGeneral"
        Me.grpGeneral.ResumeLayout(False)
        Me.grpGeneral.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.nudAutoExitCheckInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.Panel7.ResumeLayout(False)
        Me.pnlHighlightEntrants.ResumeLayout(False)
        Me.pnlHighlightEntrants.PerformLayout()
        CType(Me.numOccupantHighlight_3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numOccupantHighlight_2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numOccupantHighlight_1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel11.ResumeLayout(False)
        Me.Panel11.PerformLayout()
        CType(Me.nudThumbnailQuality, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudThumbnailSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudTileImageH, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudTileImageW, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudOccupancyTileW, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudOccupancyTileH, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMusterTileW, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMusterTileH, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        CType(Me.nudUserAccessCountResetTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPasswordExpirationDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grpGeneral As GroupBox
    Friend WithEvents Label51 As Label
    Friend WithEvents chkAutoExitWithoutBadgeActivity As CheckBox
    Friend WithEvents Label11 As Label
    Friend WithEvents txtAutoExituser As TextBox
    Friend WithEvents Panel7 As Panel
    Friend WithEvents chkHighlightOccupants As CheckBox
    Friend WithEvents pnlHighlightEntrants As Panel
    Friend WithEvents lblOccupantHighlight_3 As Label
    Friend WithEvents lblOccupantHighlight_2 As Label
    Friend WithEvents lblOccupantHighlight_1 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents numOccupantHighlight_3 As NumericUpDown
    Friend WithEvents Label28 As Label
    Friend WithEvents numOccupantHighlight_2 As NumericUpDown
    Friend WithEvents Label27 As Label
    Friend WithEvents numOccupantHighlight_1 As NumericUpDown
    Friend WithEvents Label26 As Label
    Friend WithEvents Label25 As Label
    Friend WithEvents Label23 As Label
    Friend WithEvents Label21 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents btnPictures As Button
    Friend WithEvents Label9 As Label
    Friend WithEvents chkMoveMouseToKeepAwake As CheckBox
    Friend WithEvents chkUpdateUserZoneOnVerification As CheckBox
    Friend WithEvents nudThumbnailSize As NumericUpDown
    Friend WithEvents Label162 As Label
    Friend WithEvents nudThumbnailQuality As NumericUpDown
    Friend WithEvents Label161 As Label
    Friend WithEvents chkMainAppFunction As CheckedListBox
    Friend WithEvents ColorDialog1 As ColorDialog
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents txtTimestampDisplayFormat As TextBox
    Friend WithEvents lblTimestampFormat As Label
    Friend WithEvents cboCameraSettingsToUse As ComboBox
    Friend WithEvents cboCameraToUse As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents Label17 As Label
    Friend WithEvents btnDefaultOccupancyTileSize As Button
    Friend WithEvents nudOccupancyTileW As NumericUpDown
    Friend WithEvents nudOccupancyTileH As NumericUpDown
    Friend WithEvents Label10 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents btnDefaultMusterTileSize As Button
    Friend WithEvents nudMusterTileW As NumericUpDown
    Friend WithEvents nudMusterTileH As NumericUpDown
    Friend WithEvents Label8 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents btnDefaultTileImageSize As Button
    Friend WithEvents Label6 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents nudTileImageW As NumericUpDown
    Friend WithEvents nudTileImageH As NumericUpDown
    Friend WithEvents nudAutoExitCheckInterval As NumericUpDown
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents Panel11 As Panel
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents chkShowBadgeNumbersInOccupancyAndMuster As CheckBox
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents chkEnableUserAccessCountReset As CheckBox
    Friend WithEvents cboUserAccessCountResetTimeAmPm As ComboBox
    Friend WithEvents nudUserAccessCountResetTime As NumericUpDown
    Friend WithEvents lblUserAccessCountResetTime As Label
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents lblPasswordExpirationDays As Label
    Friend WithEvents nudPasswordExpirationDays As NumericUpDown
    Friend WithEvents chkEnforceStrictPassword As CheckBox
End Class
