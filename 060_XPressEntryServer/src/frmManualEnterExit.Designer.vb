<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmManualEnterExit
    Inherits Ralvaria.Forms.frmRTLBase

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmManualEnterExit))
        Me.ilsUsers = New System.Windows.Forms.ImageList(Me.components)
        Me.tmrUserSearch = New System.Windows.Forms.Timer(Me.components)
        Me.chkAutoProcess = New System.Windows.Forms.CheckBox()
        Me.tmrUpdateTime = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblInstructionsAndResults = New System.Windows.Forms.Label()
        Me.cpnlMain = New Ralvaria.Controls.CustomPanel()
        Me.lblNoMatches = New System.Windows.Forms.Label()
        Me.rdbCurrentDate = New System.Windows.Forms.RadioButton()
        Me.rdbPastDate = New System.Windows.Forms.RadioButton()
        Me.picEnter = New System.Windows.Forms.PictureBox()
        Me.cpnlBadge = New Ralvaria.Controls.CustomPanel()
        Me.lblUserID = New System.Windows.Forms.Label()
        Me.lblUserDetails = New System.Windows.Forms.Label()
        Me.CustomPanel1 = New Ralvaria.Controls.CustomPanel()
        Me.picUser = New System.Windows.Forms.PictureBox()
        Me.CustomPanel2 = New Ralvaria.Controls.CustomPanel()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.cboManwaysOrZones = New System.Windows.Forms.ComboBox()
        Me.CustomPanel4 = New Ralvaria.Controls.CustomPanel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblTime = New System.Windows.Forms.Label()
        Me.CustomPanel5 = New Ralvaria.Controls.CustomPanel()
        Me.lblManwayOrZone = New System.Windows.Forms.Label()
        Me.pnlPastTime = New System.Windows.Forms.Panel()
        Me.dtpManualDate = New System.Windows.Forms.DateTimePicker()
        Me.cboManualHour = New System.Windows.Forms.ComboBox()
        Me.btnPastOk = New System.Windows.Forms.Button()
        Me.cboManualMinute = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboManualAMPM = New System.Windows.Forms.ComboBox()
        Me.lsvUsers = New Ralvaria.Controls.ListViewX.ListViewFF()
        Me.ColumnHeader7 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader8 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader9 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader10 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader11 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader12 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.btnManualEnterExit = New System.Windows.Forms.Button()
        Me.lblEnterUser = New System.Windows.Forms.Label()
        Me.txtManualSearch = New System.Windows.Forms.TextBox()
        Me.pnlEntryHighlight = New System.Windows.Forms.Panel()
        Me.pnlExitHighlight = New System.Windows.Forms.Panel()
        Me.pnlMusterHighlight = New System.Windows.Forms.Panel()
        Me.picExitMode = New System.Windows.Forms.PictureBox()
        Me.picEntryMode = New System.Windows.Forms.PictureBox()
        Me.picMusterMode = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboReaderProfile = New System.Windows.Forms.ComboBox()
        Me.cpnlMain.SuspendLayout()
        CType(Me.picEnter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cpnlBadge.SuspendLayout()
        Me.CustomPanel1.SuspendLayout()
        CType(Me.picUser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.CustomPanel2.SuspendLayout()
        Me.CustomPanel4.SuspendLayout()
        Me.CustomPanel5.SuspendLayout()
        Me.pnlPastTime.SuspendLayout()
        CType(Me.picExitMode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picEntryMode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMusterMode, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ilsUsers
        '
        Me.ilsUsers.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
        resources.ApplyResources(Me.ilsUsers, "ilsUsers")
        Me.ilsUsers.TransparentColor = System.Drawing.Color.Transparent
        '
        'tmrUserSearch
        '
        Me.tmrUserSearch.Interval = 500
        '
        'chkAutoProcess
        '
        Me.chkAutoProcess.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.chkAutoProcess, "chkAutoProcess")
        Me.chkAutoProcess.Name = "chkAutoProcess"
        Me.ToolTip1.SetToolTip(Me.chkAutoProcess, resources.GetString("chkAutoProcess.ToolTip"))
        Me.chkAutoProcess.UseVisualStyleBackColor = False
        '
        'tmrUpdateTime
        '
        Me.tmrUpdateTime.Interval = 1000
        '
        'lblInstructionsAndResults
        '
        Me.lblInstructionsAndResults.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(206, Byte), Integer), CType(CType(0, Byte), Integer))
        resources.ApplyResources(Me.lblInstructionsAndResults, "lblInstructionsAndResults")
        Me.lblInstructionsAndResults.ForeColor = System.Drawing.Color.Black
        Me.lblInstructionsAndResults.Name = "lblInstructionsAndResults"
        '
        'cpnlMain
        '
        resources.ApplyResources(Me.cpnlMain, "cpnlMain")
        Me.cpnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(206, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cpnlMain.BackColor2 = System.Drawing.SystemColors.Control
        Me.cpnlMain.BorderWidth = 4
        Me.cpnlMain.Controls.Add(Me.lblNoMatches)
        Me.cpnlMain.Controls.Add(Me.rdbCurrentDate)
        Me.cpnlMain.Controls.Add(Me.rdbPastDate)
        Me.cpnlMain.Controls.Add(Me.picEnter)
        Me.cpnlMain.Controls.Add(Me.cpnlBadge)
        Me.cpnlMain.Controls.Add(Me.cboManwaysOrZones)
        Me.cpnlMain.Controls.Add(Me.CustomPanel4)
        Me.cpnlMain.Controls.Add(Me.CustomPanel5)
        Me.cpnlMain.Controls.Add(Me.chkAutoProcess)
        Me.cpnlMain.Controls.Add(Me.pnlPastTime)
        Me.cpnlMain.Controls.Add(Me.lsvUsers)
        Me.cpnlMain.Controls.Add(Me.btnManualEnterExit)
        Me.cpnlMain.Controls.Add(Me.lblEnterUser)
        Me.cpnlMain.Controls.Add(Me.txtManualSearch)
        Me.cpnlMain.CurveMode = Ralvaria.Controls.CornerCurveMode.Both_Right
        Me.cpnlMain.GradientMode = Ralvaria.Controls.LinearGradientMode.Vertical
        Me.cpnlMain.Name = "cpnlMain"
        '
        'lblNoMatches
        '
        Me.lblNoMatches.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.lblNoMatches, "lblNoMatches")
        Me.lblNoMatches.ForeColor = System.Drawing.Color.Black
        Me.lblNoMatches.Name = "lblNoMatches"
        '
        'rdbCurrentDate
        '
        resources.ApplyResources(Me.rdbCurrentDate, "rdbCurrentDate")
        Me.rdbCurrentDate.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.rdbCurrentDate.Checked = True
        Me.rdbCurrentDate.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.rdbCurrentDate.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.rdbCurrentDate.ForeColor = System.Drawing.Color.Black
        Me.rdbCurrentDate.Name = "rdbCurrentDate"
        Me.rdbCurrentDate.TabStop = True
        Me.rdbCurrentDate.UseVisualStyleBackColor = False
        '
        'rdbPastDate
        '
        resources.ApplyResources(Me.rdbPastDate, "rdbPastDate")
        Me.rdbPastDate.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.rdbPastDate.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.rdbPastDate.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.rdbPastDate.ForeColor = System.Drawing.Color.Black
        Me.rdbPastDate.Name = "rdbPastDate"
        Me.rdbPastDate.UseVisualStyleBackColor = False
        '
        'picEnter
        '
        Me.picEnter.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.picEnter, "picEnter")
        Me.picEnter.Name = "picEnter"
        Me.picEnter.TabStop = False
        '
        'cpnlBadge
        '
        Me.cpnlBadge.BackColor = System.Drawing.Color.LightGray
        Me.cpnlBadge.BackColor2 = System.Drawing.Color.White
        Me.cpnlBadge.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.cpnlBadge.BorderWidth = 3
        Me.cpnlBadge.Controls.Add(Me.lblUserID)
        Me.cpnlBadge.Controls.Add(Me.lblUserDetails)
        Me.cpnlBadge.Controls.Add(Me.CustomPanel1)
        Me.cpnlBadge.Controls.Add(Me.CustomPanel2)
        Me.cpnlBadge.Curvature = 10
        Me.cpnlBadge.GradientMode = Ralvaria.Controls.LinearGradientMode.Horizontal
        resources.ApplyResources(Me.cpnlBadge, "cpnlBadge")
        Me.cpnlBadge.Name = "cpnlBadge"
        '
        'lblUserID
        '
        resources.ApplyResources(Me.lblUserID, "lblUserID")
        Me.lblUserID.Name = "lblUserID"
        '
        'lblUserDetails
        '
        Me.lblUserDetails.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblUserDetails, "lblUserDetails")
        Me.lblUserDetails.Name = "lblUserDetails"
        '
        'CustomPanel1
        '
        resources.ApplyResources(Me.CustomPanel1, "CustomPanel1")
        Me.CustomPanel1.BackColor = System.Drawing.Color.Black
        Me.CustomPanel1.BackColor2 = System.Drawing.Color.White
        Me.CustomPanel1.BorderColor = System.Drawing.Color.Black
        Me.CustomPanel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.CustomPanel1.BorderWidth = 3
        Me.CustomPanel1.Controls.Add(Me.picUser)
        Me.CustomPanel1.Curvature = 5
        Me.CustomPanel1.CurveMode = Ralvaria.Controls.CornerCurveMode.Both_Left
        Me.CustomPanel1.Name = "CustomPanel1"
        '
        'picUser
        '
        Me.picUser.BackColor = System.Drawing.SystemColors.Control
        resources.ApplyResources(Me.picUser, "picUser")
        Me.picUser.Name = "picUser"
        Me.picUser.TabStop = False
        '
        'CustomPanel2
        '
        resources.ApplyResources(Me.CustomPanel2, "CustomPanel2")
        Me.CustomPanel2.BackColor = System.Drawing.Color.LightSkyBlue
        Me.CustomPanel2.BackColor2 = System.Drawing.Color.LightSkyBlue
        Me.CustomPanel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.CustomPanel2.BorderWidth = 4
        Me.CustomPanel2.Controls.Add(Me.lblUserName)
        Me.CustomPanel2.Curvature = 5
        Me.CustomPanel2.CurveMode = Ralvaria.Controls.CornerCurveMode.Both_Right
        Me.CustomPanel2.GradientMode = Ralvaria.Controls.LinearGradientMode.Horizontal
        Me.CustomPanel2.Name = "CustomPanel2"
        '
        'lblUserName
        '
        resources.ApplyResources(Me.lblUserName, "lblUserName")
        Me.lblUserName.Name = "lblUserName"
        '
        'cboManwaysOrZones
        '
        Me.cboManwaysOrZones.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboManwaysOrZones, "cboManwaysOrZones")
        Me.cboManwaysOrZones.FormattingEnabled = True
        Me.cboManwaysOrZones.Name = "cboManwaysOrZones"
        Me.cboManwaysOrZones.Sorted = True
        '
        'CustomPanel4
        '
        resources.ApplyResources(Me.CustomPanel4, "CustomPanel4")
        Me.CustomPanel4.BackColor = System.Drawing.Color.LightGray
        Me.CustomPanel4.BackColor2 = System.Drawing.Color.White
        Me.CustomPanel4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.CustomPanel4.BorderWidth = 2
        Me.CustomPanel4.Controls.Add(Me.Label3)
        Me.CustomPanel4.Controls.Add(Me.lblTime)
        Me.CustomPanel4.Curvature = 5
        Me.CustomPanel4.CurveMode = Ralvaria.Controls.CornerCurveMode.Both_Right
        Me.CustomPanel4.GradientMode = Ralvaria.Controls.LinearGradientMode.Horizontal
        Me.CustomPanel4.Name = "CustomPanel4"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Name = "Label3"
        '
        'lblTime
        '
        resources.ApplyResources(Me.lblTime, "lblTime")
        Me.lblTime.Name = "lblTime"
        '
        'CustomPanel5
        '
        resources.ApplyResources(Me.CustomPanel5, "CustomPanel5")
        Me.CustomPanel5.BackColor = System.Drawing.Color.LightGray
        Me.CustomPanel5.BackColor2 = System.Drawing.Color.White
        Me.CustomPanel5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.CustomPanel5.BorderWidth = 2
        Me.CustomPanel5.Controls.Add(Me.lblManwayOrZone)
        Me.CustomPanel5.Curvature = 5
        Me.CustomPanel5.CurveMode = Ralvaria.Controls.CornerCurveMode.Both_Right
        Me.CustomPanel5.GradientMode = Ralvaria.Controls.LinearGradientMode.Horizontal
        Me.CustomPanel5.Name = "CustomPanel5"
        '
        'lblManwayOrZone
        '
        resources.ApplyResources(Me.lblManwayOrZone, "lblManwayOrZone")
        Me.lblManwayOrZone.Name = "lblManwayOrZone"
        '
        'pnlPastTime
        '
        Me.pnlPastTime.Controls.Add(Me.dtpManualDate)
        Me.pnlPastTime.Controls.Add(Me.cboManualHour)
        Me.pnlPastTime.Controls.Add(Me.btnPastOk)
        Me.pnlPastTime.Controls.Add(Me.cboManualMinute)
        Me.pnlPastTime.Controls.Add(Me.Label6)
        Me.pnlPastTime.Controls.Add(Me.cboManualAMPM)
        resources.ApplyResources(Me.pnlPastTime, "pnlPastTime")
        Me.pnlPastTime.Name = "pnlPastTime"
        '
        'dtpManualDate
        '
        resources.ApplyResources(Me.dtpManualDate, "dtpManualDate")
        Me.dtpManualDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpManualDate.Name = "dtpManualDate"
        '
        'cboManualHour
        '
        Me.cboManualHour.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboManualHour.FormattingEnabled = True
        Me.cboManualHour.Items.AddRange(New Object() {resources.GetString("cboManualHour.Items"), resources.GetString("cboManualHour.Items1"), resources.GetString("cboManualHour.Items2"), resources.GetString("cboManualHour.Items3"), resources.GetString("cboManualHour.Items4"), resources.GetString("cboManualHour.Items5"), resources.GetString("cboManualHour.Items6"), resources.GetString("cboManualHour.Items7"), resources.GetString("cboManualHour.Items8"), resources.GetString("cboManualHour.Items9"), resources.GetString("cboManualHour.Items10"), resources.GetString("cboManualHour.Items11"), resources.GetString("cboManualHour.Items12")})
        resources.ApplyResources(Me.cboManualHour, "cboManualHour")
        Me.cboManualHour.Name = "cboManualHour"
        '
        'btnPastOk
        '
        resources.ApplyResources(Me.btnPastOk, "btnPastOk")
        Me.btnPastOk.Name = "btnPastOk"
        Me.btnPastOk.UseVisualStyleBackColor = True
        '
        'cboManualMinute
        '
        Me.cboManualMinute.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboManualMinute.FormattingEnabled = True
        Me.cboManualMinute.Items.AddRange(New Object() {resources.GetString("cboManualMinute.Items"), resources.GetString("cboManualMinute.Items1"), resources.GetString("cboManualMinute.Items2"), resources.GetString("cboManualMinute.Items3"), resources.GetString("cboManualMinute.Items4"), resources.GetString("cboManualMinute.Items5"), resources.GetString("cboManualMinute.Items6"), resources.GetString("cboManualMinute.Items7"), resources.GetString("cboManualMinute.Items8"), resources.GetString("cboManualMinute.Items9"), resources.GetString("cboManualMinute.Items10"), resources.GetString("cboManualMinute.Items11"), resources.GetString("cboManualMinute.Items12"), resources.GetString("cboManualMinute.Items13"), resources.GetString("cboManualMinute.Items14"), resources.GetString("cboManualMinute.Items15"), resources.GetString("cboManualMinute.Items16"), resources.GetString("cboManualMinute.Items17"), resources.GetString("cboManualMinute.Items18"), resources.GetString("cboManualMinute.Items19"), resources.GetString("cboManualMinute.Items20"), resources.GetString("cboManualMinute.Items21"), resources.GetString("cboManualMinute.Items22"), resources.GetString("cboManualMinute.Items23"), resources.GetString("cboManualMinute.Items24"), resources.GetString("cboManualMinute.Items25"), resources.GetString("cboManualMinute.Items26"), resources.GetString("cboManualMinute.Items27"), resources.GetString("cboManualMinute.Items28"), resources.GetString("cboManualMinute.Items29"), resources.GetString("cboManualMinute.Items30"), resources.GetString("cboManualMinute.Items31"), resources.GetString("cboManualMinute.Items32"), resources.GetString("cboManualMinute.Items33"), resources.GetString("cboManualMinute.Items34"), resources.GetString("cboManualMinute.Items35"), resources.GetString("cboManualMinute.Items36"), resources.GetString("cboManualMinute.Items37"), resources.GetString("cboManualMinute.Items38"), resources.GetString("cboManualMinute.Items39"), resources.GetString("cboManualMinute.Items40"), resources.GetString("cboManualMinute.Items41"), resources.GetString("cboManualMinute.Items42"), resources.GetString("cboManualMinute.Items43"), resources.GetString("cboManualMinute.Items44"), resources.GetString("cboManualMinute.Items45"), resources.GetString("cboManualMinute.Items46"), resources.GetString("cboManualMinute.Items47"), resources.GetString("cboManualMinute.Items48"), resources.GetString("cboManualMinute.Items49"), resources.GetString("cboManualMinute.Items50"), resources.GetString("cboManualMinute.Items51"), resources.GetString("cboManualMinute.Items52"), resources.GetString("cboManualMinute.Items53"), resources.GetString("cboManualMinute.Items54"), resources.GetString("cboManualMinute.Items55"), resources.GetString("cboManualMinute.Items56"), resources.GetString("cboManualMinute.Items57"), resources.GetString("cboManualMinute.Items58"), resources.GetString("cboManualMinute.Items59")})
        resources.ApplyResources(Me.cboManualMinute, "cboManualMinute")
        Me.cboManualMinute.Name = "cboManualMinute"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'cboManualAMPM
        '
        Me.cboManualAMPM.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboManualAMPM.FormattingEnabled = True
        Me.cboManualAMPM.Items.AddRange(New Object() {resources.GetString("cboManualAMPM.Items"), resources.GetString("cboManualAMPM.Items1")})
        resources.ApplyResources(Me.cboManualAMPM, "cboManualAMPM")
        Me.cboManualAMPM.Name = "cboManualAMPM"
        '
        'lsvUsers
        '
        Me.lsvUsers.AllowColumnReorder = True
        Me.lsvUsers.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader7, Me.ColumnHeader8, Me.ColumnHeader9, Me.ColumnHeader10, Me.ColumnHeader11, Me.ColumnHeader12})
        Me.lsvUsers.HideSelection = False
        Me.lsvUsers.HoverSelection = True
        Me.lsvUsers.LargeImageList = Me.ilsUsers
        resources.ApplyResources(Me.lsvUsers, "lsvUsers")
        Me.lsvUsers.MultiSelect = False
        Me.lsvUsers.Name = "lsvUsers"
        Me.lsvUsers.SmallImageList = Me.ilsUsers
        Me.lsvUsers.TileSize = New System.Drawing.Size(335, 102)
        Me.lsvUsers.UseCompatibleStateImageBehavior = False
        Me.lsvUsers.View = System.Windows.Forms.View.Tile
        '
        'ColumnHeader7
        '
        resources.ApplyResources(Me.ColumnHeader7, "ColumnHeader7")
        '
        'ColumnHeader8
        '
        resources.ApplyResources(Me.ColumnHeader8, "ColumnHeader8")
        '
        'ColumnHeader9
        '
        resources.ApplyResources(Me.ColumnHeader9, "ColumnHeader9")
        '
        'ColumnHeader10
        '
        resources.ApplyResources(Me.ColumnHeader10, "ColumnHeader10")
        '
        'ColumnHeader11
        '
        resources.ApplyResources(Me.ColumnHeader11, "ColumnHeader11")
        '
        'ColumnHeader12
        '
        resources.ApplyResources(Me.ColumnHeader12, "ColumnHeader12")
        '
        'btnManualEnterExit
        '
        Me.btnManualEnterExit.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnManualEnterExit, "btnManualEnterExit")
        Me.btnManualEnterExit.Name = "btnManualEnterExit"
        Me.btnManualEnterExit.UseVisualStyleBackColor = False
        '
        'lblEnterUser
        '
        Me.lblEnterUser.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.lblEnterUser, "lblEnterUser")
        Me.lblEnterUser.ForeColor = System.Drawing.Color.Gray
        Me.lblEnterUser.Name = "lblEnterUser"
        '
        'txtManualSearch
        '
        resources.ApplyResources(Me.txtManualSearch, "txtManualSearch")
        Me.txtManualSearch.Name = "txtManualSearch"
        '
        'pnlEntryHighlight
        '
        Me.pnlEntryHighlight.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(206, Byte), Integer), CType(CType(0, Byte), Integer))
        resources.ApplyResources(Me.pnlEntryHighlight, "pnlEntryHighlight")
        Me.pnlEntryHighlight.Name = "pnlEntryHighlight"
        '
        'pnlExitHighlight
        '
        Me.pnlExitHighlight.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(150, Byte), Integer), CType(CType(209, Byte), Integer))
        resources.ApplyResources(Me.pnlExitHighlight, "pnlExitHighlight")
        Me.pnlExitHighlight.Name = "pnlExitHighlight"
        '
        'pnlMusterHighlight
        '
        Me.pnlMusterHighlight.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(254, Byte), Integer), CType(CType(116, Byte), Integer))
        resources.ApplyResources(Me.pnlMusterHighlight, "pnlMusterHighlight")
        Me.pnlMusterHighlight.Name = "pnlMusterHighlight"
        '
        'picExitMode
        '
        Me.picExitMode.Image = My.Resources.mode_exit_grey
        resources.ApplyResources(Me.picExitMode, "picExitMode")
        Me.picExitMode.Name = "picExitMode"
        Me.picExitMode.TabStop = False
        '
        'picEntryMode
        '
        Me.picEntryMode.Image = My.Resources.mode_entry_color
        resources.ApplyResources(Me.picEntryMode, "picEntryMode")
        Me.picEntryMode.Name = "picEntryMode"
        Me.picEntryMode.TabStop = False
        '
        'picMusterMode
        '
        Me.picMusterMode.Image = My.Resources.mode_muster_grey
        resources.ApplyResources(Me.picMusterMode, "picMusterMode")
        Me.picMusterMode.Name = "picMusterMode"
        Me.picMusterMode.TabStop = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(206, Byte), Integer), CType(CType(0, Byte), Integer))
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Name = "Label1"
        '
        'cboReaderProfile
        '
        Me.cboReaderProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboReaderProfile, "cboReaderProfile")
        Me.cboReaderProfile.FormattingEnabled = True
        Me.cboReaderProfile.Name = "cboReaderProfile"
        Me.cboReaderProfile.Sorted = True
        '
        'frmManualEnterExit
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.Controls.Add(Me.cboReaderProfile)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblInstructionsAndResults)
        Me.Controls.Add(Me.picMusterMode)
        Me.Controls.Add(Me.picEntryMode)
        Me.Controls.Add(Me.picExitMode)
        Me.Controls.Add(Me.cpnlMain)
        Me.Controls.Add(Me.pnlEntryHighlight)
        Me.Controls.Add(Me.pnlMusterHighlight)
        Me.Controls.Add(Me.pnlExitHighlight)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmManualEnterExit"
        Me.cpnlMain.ResumeLayout(False)
        Me.cpnlMain.PerformLayout()
        CType(Me.picEnter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cpnlBadge.ResumeLayout(False)
        Me.CustomPanel1.ResumeLayout(False)
        CType(Me.picUser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CustomPanel2.ResumeLayout(False)
        Me.CustomPanel4.ResumeLayout(False)
        Me.CustomPanel4.PerformLayout()
        Me.CustomPanel5.ResumeLayout(False)
        Me.CustomPanel5.PerformLayout()
        Me.pnlPastTime.ResumeLayout(False)
        Me.pnlPastTime.PerformLayout()
        CType(Me.picExitMode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picEntryMode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMusterMode, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ilsUsers As ImageList
    Friend WithEvents tmrUserSearch As Timer
    Friend WithEvents chkAutoProcess As CheckBox
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents tmrUpdateTime As Timer
    Friend WithEvents lblInstructionsAndResults As Label
    Friend WithEvents cpnlMain As Ralvaria.Controls.CustomPanel
    Friend WithEvents pnlPastTime As Panel
    Friend WithEvents dtpManualDate As DateTimePicker
    Friend WithEvents cboManualHour As ComboBox
    Friend WithEvents btnPastOk As Button
    Friend WithEvents cboManualMinute As ComboBox
    Friend WithEvents Label6 As Label
    Friend WithEvents cboManualAMPM As ComboBox
    Friend WithEvents lblEnterUser As Label
    Friend WithEvents rdbCurrentDate As RadioButton
    Friend WithEvents btnManualEnterExit As Button
    Friend WithEvents rdbPastDate As RadioButton
    Friend WithEvents picEnter As PictureBox
    Friend WithEvents cpnlBadge As Ralvaria.Controls.CustomPanel
    Friend WithEvents lblUserID As Label
    Friend WithEvents lblUserDetails As Label
    Friend WithEvents CustomPanel1 As Ralvaria.Controls.CustomPanel
    Friend WithEvents picUser As PictureBox
    Friend WithEvents CustomPanel2 As Ralvaria.Controls.CustomPanel
    Friend WithEvents lblUserName As Label
    Friend WithEvents cboManwaysOrZones As ComboBox
    Friend WithEvents txtManualSearch As TextBox
    Friend WithEvents lsvUsers As Ralvaria.Controls.ListViewX.ListViewFF
    Friend WithEvents ColumnHeader7 As ColumnHeader
    Friend WithEvents ColumnHeader8 As ColumnHeader
    Friend WithEvents ColumnHeader9 As ColumnHeader
    Friend WithEvents ColumnHeader10 As ColumnHeader
    Friend WithEvents ColumnHeader11 As ColumnHeader
    Friend WithEvents ColumnHeader12 As ColumnHeader
    Friend WithEvents CustomPanel4 As Ralvaria.Controls.CustomPanel
    Friend WithEvents Label3 As Label
    Friend WithEvents lblTime As Label
    Friend WithEvents CustomPanel5 As Ralvaria.Controls.CustomPanel
    Friend WithEvents lblManwayOrZone As Label
    Friend WithEvents pnlEntryHighlight As Panel
    Friend WithEvents pnlExitHighlight As Panel
    Friend WithEvents pnlMusterHighlight As Panel
    Friend WithEvents picExitMode As PictureBox
    Friend WithEvents picEntryMode As PictureBox
    Friend WithEvents picMusterMode As PictureBox
    Friend WithEvents lblNoMatches As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cboReaderProfile As ComboBox

End Class
