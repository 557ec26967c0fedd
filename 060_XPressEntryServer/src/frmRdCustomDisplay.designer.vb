<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdCustomDisplay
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdCustomDisplay))
        Me.Label81 = New System.Windows.Forms.Label()
        Me.txtCustomUser = New System.Windows.Forms.TextBox()
        Me.tcCustomDisplay = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.txtCustomDisplaySQL1 = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.txtCustomDisplaySQL2 = New System.Windows.Forms.TextBox()
        Me.btnCustomSQLTestSecondary = New System.Windows.Forms.Button()
        Me.lblCustomSQLTest = New System.Windows.Forms.Label()
        Me.btnCustomSQLDefault = New System.Windows.Forms.Button()
        Me.btnCustomSQLTestPrimary = New System.Windows.Forms.Button()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.chkMaxScanHistoryCount = New System.Windows.Forms.CheckBox()
        Me.nudMaxScanHistoryCount = New System.Windows.Forms.NumericUpDown()
        Me.nudSmallImgSize = New System.Windows.Forms.NumericUpDown()
        Me.chkEnableSmallImg = New System.Windows.Forms.CheckBox()
        Me.nudTextSize = New System.Windows.Forms.NumericUpDown()
        Me.groupbox1 = New System.Windows.Forms.GroupBox()
        Me.rdLastNameFirst = New System.Windows.Forms.RadioButton()
        Me.rdFirstNameFirst = New System.Windows.Forms.RadioButton()
        Me.chkTextSize = New System.Windows.Forms.CheckBox()
        Me.txtReaderLogoHeight = New System.Windows.Forms.TextBox()
        Me.lblReaderLogoHeight = New System.Windows.Forms.Label()
        Me.txtReaderResultDisplayTime = New System.Windows.Forms.TextBox()
        Me.picReaderLogo = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkReaderUseLogoFile = New System.Windows.Forms.CheckBox()
        Me.btnOpenLogo = New System.Windows.Forms.Button()
        Me.chkReaderDisplayImages = New System.Windows.Forms.CheckBox()
        Me.txtStatusSoftAntiPassback = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtStatusAntiPassback = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtStatusUserNotFound = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtStatusAccessDenied = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtStatusAccessGrantedExit = New System.Windows.Forms.TextBox()
        Me.Label136 = New System.Windows.Forms.Label()
        Me.txtStatusAccessGrantedEntry = New System.Windows.Forms.TextBox()
        Me.Label135 = New System.Windows.Forms.Label()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.chkCustomDisplaySQL1 = New System.Windows.Forms.CheckBox()
        Me.chkCustomDisplaySQL2 = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label80 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.grpReaderGender = New System.Windows.Forms.GroupBox()
        Me.chkReaderEnableGenderFilter = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtPresentBadge = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.ttToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.tcCustomDisplay.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        CType(Me.nudMaxScanHistoryCount, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSmallImgSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudTextSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.groupbox1.SuspendLayout()
        CType(Me.picReaderLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.grpReaderGender.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label81
        '
        resources.ApplyResources(Me.Label81, "Label81")
        Me.Label81.Name = "Label81"
        '
        'txtCustomUser
        '
        resources.ApplyResources(Me.txtCustomUser, "txtCustomUser")
        Me.txtCustomUser.Name = "txtCustomUser"
        '
        'tcCustomDisplay
        '
        Me.tcCustomDisplay.Controls.Add(Me.TabPage1)
        Me.tcCustomDisplay.Controls.Add(Me.TabPage2)
        resources.ApplyResources(Me.tcCustomDisplay, "tcCustomDisplay")
        Me.tcCustomDisplay.Name = "tcCustomDisplay"
        Me.tcCustomDisplay.SelectedIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.txtCustomDisplaySQL1)
        resources.ApplyResources(Me.TabPage1, "TabPage1")
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'txtCustomDisplaySQL1
        '
        resources.ApplyResources(Me.txtCustomDisplaySQL1, "txtCustomDisplaySQL1")
        Me.txtCustomDisplaySQL1.Name = "txtCustomDisplaySQL1"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.txtCustomDisplaySQL2)
        resources.ApplyResources(Me.TabPage2, "TabPage2")
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'txtCustomDisplaySQL2
        '
        resources.ApplyResources(Me.txtCustomDisplaySQL2, "txtCustomDisplaySQL2")
        Me.txtCustomDisplaySQL2.Name = "txtCustomDisplaySQL2"
        '
        'btnCustomSQLTestSecondary
        '
        resources.ApplyResources(Me.btnCustomSQLTestSecondary, "btnCustomSQLTestSecondary")
        Me.btnCustomSQLTestSecondary.Name = "btnCustomSQLTestSecondary"
        Me.btnCustomSQLTestSecondary.UseVisualStyleBackColor = True
        '
        'lblCustomSQLTest
        '
        Me.lblCustomSQLTest.BackColor = System.Drawing.Color.LightGray
        Me.lblCustomSQLTest.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.lblCustomSQLTest, "lblCustomSQLTest")
        Me.lblCustomSQLTest.Name = "lblCustomSQLTest"
        '
        'btnCustomSQLDefault
        '
        resources.ApplyResources(Me.btnCustomSQLDefault, "btnCustomSQLDefault")
        Me.btnCustomSQLDefault.Name = "btnCustomSQLDefault"
        Me.btnCustomSQLDefault.UseVisualStyleBackColor = True
        '
        'btnCustomSQLTestPrimary
        '
        resources.ApplyResources(Me.btnCustomSQLTestPrimary, "btnCustomSQLTestPrimary")
        Me.btnCustomSQLTestPrimary.Name = "btnCustomSQLTestPrimary"
        Me.btnCustomSQLTestPrimary.UseVisualStyleBackColor = True
        '
        'GroupBox8
        '
        Me.GroupBox8.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox8.Controls.Add(Me.chkMaxScanHistoryCount)
        Me.GroupBox8.Controls.Add(Me.nudMaxScanHistoryCount)
        Me.GroupBox8.Controls.Add(Me.nudSmallImgSize)
        Me.GroupBox8.Controls.Add(Me.chkEnableSmallImg)
        Me.GroupBox8.Controls.Add(Me.nudTextSize)
        Me.GroupBox8.Controls.Add(Me.groupbox1)
        Me.GroupBox8.Controls.Add(Me.chkTextSize)
        Me.GroupBox8.Controls.Add(Me.txtReaderLogoHeight)
        Me.GroupBox8.Controls.Add(Me.lblReaderLogoHeight)
        Me.GroupBox8.Controls.Add(Me.txtReaderResultDisplayTime)
        Me.GroupBox8.Controls.Add(Me.picReaderLogo)
        Me.GroupBox8.Controls.Add(Me.Label1)
        Me.GroupBox8.Controls.Add(Me.chkReaderUseLogoFile)
        Me.GroupBox8.Controls.Add(Me.btnOpenLogo)
        Me.GroupBox8.Controls.Add(Me.chkReaderDisplayImages)
        resources.ApplyResources(Me.GroupBox8, "GroupBox8")
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.TabStop = False
        '
        'chkMaxScanHistoryCount
        '
        resources.ApplyResources(Me.chkMaxScanHistoryCount, "chkMaxScanHistoryCount")
        Me.chkMaxScanHistoryCount.Name = "chkMaxScanHistoryCount"
        Me.chkMaxScanHistoryCount.UseVisualStyleBackColor = True
        '
        'nudMaxScanHistoryCount
        '
        resources.ApplyResources(Me.nudMaxScanHistoryCount, "nudMaxScanHistoryCount")
        Me.nudMaxScanHistoryCount.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudMaxScanHistoryCount.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMaxScanHistoryCount.Name = "nudMaxScanHistoryCount"
        Me.nudMaxScanHistoryCount.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudSmallImgSize
        '
        resources.ApplyResources(Me.nudSmallImgSize, "nudSmallImgSize")
        Me.nudSmallImgSize.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudSmallImgSize.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudSmallImgSize.Name = "nudSmallImgSize"
        Me.nudSmallImgSize.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'chkEnableSmallImg
        '
        resources.ApplyResources(Me.chkEnableSmallImg, "chkEnableSmallImg")
        Me.chkEnableSmallImg.Name = "chkEnableSmallImg"
        Me.chkEnableSmallImg.UseVisualStyleBackColor = True
        '
        'nudTextSize
        '
        resources.ApplyResources(Me.nudTextSize, "nudTextSize")
        Me.nudTextSize.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.nudTextSize.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudTextSize.Name = "nudTextSize"
        Me.nudTextSize.Value = New Decimal(New Integer() {20, 0, 0, 0})
        '
        'groupbox1
        '
        Me.groupbox1.Controls.Add(Me.rdLastNameFirst)
        Me.groupbox1.Controls.Add(Me.rdFirstNameFirst)
        resources.ApplyResources(Me.groupbox1, "groupbox1")
        Me.groupbox1.Name = "groupbox1"
        Me.groupbox1.TabStop = False
        '
        'rdLastNameFirst
        '
        resources.ApplyResources(Me.rdLastNameFirst, "rdLastNameFirst")
        Me.rdLastNameFirst.Checked = True
        Me.rdLastNameFirst.Name = "rdLastNameFirst"
        Me.rdLastNameFirst.TabStop = True
        Me.rdLastNameFirst.UseVisualStyleBackColor = True
        '
        'rdFirstNameFirst
        '
        resources.ApplyResources(Me.rdFirstNameFirst, "rdFirstNameFirst")
        Me.rdFirstNameFirst.Name = "rdFirstNameFirst"
        Me.rdFirstNameFirst.UseVisualStyleBackColor = True
        '
        'chkTextSize
        '
        resources.ApplyResources(Me.chkTextSize, "chkTextSize")
        Me.chkTextSize.Name = "chkTextSize"
        Me.chkTextSize.UseVisualStyleBackColor = True
        '
        'txtReaderLogoHeight
        '
        resources.ApplyResources(Me.txtReaderLogoHeight, "txtReaderLogoHeight")
        Me.txtReaderLogoHeight.Name = "txtReaderLogoHeight"
        '
        'lblReaderLogoHeight
        '
        resources.ApplyResources(Me.lblReaderLogoHeight, "lblReaderLogoHeight")
        Me.lblReaderLogoHeight.Name = "lblReaderLogoHeight"
        '
        'txtReaderResultDisplayTime
        '
        resources.ApplyResources(Me.txtReaderResultDisplayTime, "txtReaderResultDisplayTime")
        Me.txtReaderResultDisplayTime.Name = "txtReaderResultDisplayTime"
        '
        'picReaderLogo
        '
        Me.picReaderLogo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.picReaderLogo, "picReaderLogo")
        Me.picReaderLogo.Name = "picReaderLogo"
        Me.picReaderLogo.TabStop = False
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'chkReaderUseLogoFile
        '
        resources.ApplyResources(Me.chkReaderUseLogoFile, "chkReaderUseLogoFile")
        Me.chkReaderUseLogoFile.Name = "chkReaderUseLogoFile"
        Me.chkReaderUseLogoFile.UseVisualStyleBackColor = True
        '
        'btnOpenLogo
        '
        resources.ApplyResources(Me.btnOpenLogo, "btnOpenLogo")
        Me.btnOpenLogo.Name = "btnOpenLogo"
        Me.btnOpenLogo.UseVisualStyleBackColor = False
        '
        'chkReaderDisplayImages
        '
        resources.ApplyResources(Me.chkReaderDisplayImages, "chkReaderDisplayImages")
        Me.chkReaderDisplayImages.Name = "chkReaderDisplayImages"
        Me.chkReaderDisplayImages.UseVisualStyleBackColor = True
        '
        'txtStatusSoftAntiPassback
        '
        resources.ApplyResources(Me.txtStatusSoftAntiPassback, "txtStatusSoftAntiPassback")
        Me.txtStatusSoftAntiPassback.Name = "txtStatusSoftAntiPassback"
        Me.ttToolTip.SetToolTip(Me.txtStatusSoftAntiPassback, resources.GetString("txtStatusSoftAntiPassback.ToolTip"))
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'txtStatusAntiPassback
        '
        resources.ApplyResources(Me.txtStatusAntiPassback, "txtStatusAntiPassback")
        Me.txtStatusAntiPassback.Name = "txtStatusAntiPassback"
        Me.ttToolTip.SetToolTip(Me.txtStatusAntiPassback, resources.GetString("txtStatusAntiPassback.ToolTip"))
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'txtStatusUserNotFound
        '
        resources.ApplyResources(Me.txtStatusUserNotFound, "txtStatusUserNotFound")
        Me.txtStatusUserNotFound.Name = "txtStatusUserNotFound"
        Me.ttToolTip.SetToolTip(Me.txtStatusUserNotFound, resources.GetString("txtStatusUserNotFound.ToolTip"))
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'txtStatusAccessDenied
        '
        resources.ApplyResources(Me.txtStatusAccessDenied, "txtStatusAccessDenied")
        Me.txtStatusAccessDenied.Name = "txtStatusAccessDenied"
        Me.ttToolTip.SetToolTip(Me.txtStatusAccessDenied, resources.GetString("txtStatusAccessDenied.ToolTip"))
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'txtStatusAccessGrantedExit
        '
        resources.ApplyResources(Me.txtStatusAccessGrantedExit, "txtStatusAccessGrantedExit")
        Me.txtStatusAccessGrantedExit.Name = "txtStatusAccessGrantedExit"
        Me.ttToolTip.SetToolTip(Me.txtStatusAccessGrantedExit, resources.GetString("txtStatusAccessGrantedExit.ToolTip"))
        '
        'Label136
        '
        resources.ApplyResources(Me.Label136, "Label136")
        Me.Label136.Name = "Label136"
        '
        'txtStatusAccessGrantedEntry
        '
        resources.ApplyResources(Me.txtStatusAccessGrantedEntry, "txtStatusAccessGrantedEntry")
        Me.txtStatusAccessGrantedEntry.Name = "txtStatusAccessGrantedEntry"
        Me.ttToolTip.SetToolTip(Me.txtStatusAccessGrantedEntry, resources.GetString("txtStatusAccessGrantedEntry.ToolTip"))
        '
        'Label135
        '
        resources.ApplyResources(Me.Label135, "Label135")
        Me.Label135.Name = "Label135"
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCustomSQLTestPrimary)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCustomSQLDefault)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCustomSQLTestSecondary)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label81)
        Me.FlowLayoutPanel1.Controls.Add(Me.txtCustomUser)
        resources.ApplyResources(Me.FlowLayoutPanel1, "FlowLayoutPanel1")
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.Controls.Add(Me.chkCustomDisplaySQL1)
        Me.FlowLayoutPanel2.Controls.Add(Me.chkCustomDisplaySQL2)
        resources.ApplyResources(Me.FlowLayoutPanel2, "FlowLayoutPanel2")
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        '
        'chkCustomDisplaySQL1
        '
        resources.ApplyResources(Me.chkCustomDisplaySQL1, "chkCustomDisplaySQL1")
        Me.chkCustomDisplaySQL1.Name = "chkCustomDisplaySQL1"
        Me.chkCustomDisplaySQL1.UseVisualStyleBackColor = True
        '
        'chkCustomDisplaySQL2
        '
        resources.ApplyResources(Me.chkCustomDisplaySQL2, "chkCustomDisplaySQL2")
        Me.chkCustomDisplaySQL2.Name = "chkCustomDisplaySQL2"
        Me.chkCustomDisplaySQL2.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel1, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel2, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.tcCustomDisplay, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCustomSQLTest, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel2, 0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Label80)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'Label80
        '
        resources.ApplyResources(Me.Label80, "Label80")
        Me.Label80.Name = "Label80"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.grpReaderGender)
        Me.Panel2.Controls.Add(Me.GroupBox2)
        Me.Panel2.Controls.Add(Me.GroupBox8)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'grpReaderGender
        '
        Me.grpReaderGender.Controls.Add(Me.chkReaderEnableGenderFilter)
        resources.ApplyResources(Me.grpReaderGender, "grpReaderGender")
        Me.grpReaderGender.Name = "grpReaderGender"
        Me.grpReaderGender.TabStop = False
        '
        'chkReaderEnableGenderFilter
        '
        resources.ApplyResources(Me.chkReaderEnableGenderFilter, "chkReaderEnableGenderFilter")
        Me.chkReaderEnableGenderFilter.Name = "chkReaderEnableGenderFilter"
        Me.chkReaderEnableGenderFilter.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtPresentBadge)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label135)
        Me.GroupBox2.Controls.Add(Me.txtStatusSoftAntiPassback)
        Me.GroupBox2.Controls.Add(Me.txtStatusAccessGrantedEntry)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label136)
        Me.GroupBox2.Controls.Add(Me.txtStatusAntiPassback)
        Me.GroupBox2.Controls.Add(Me.txtStatusAccessGrantedExit)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.txtStatusUserNotFound)
        Me.GroupBox2.Controls.Add(Me.txtStatusAccessDenied)
        Me.GroupBox2.Controls.Add(Me.Label2)
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'txtPresentBadge
        '
        resources.ApplyResources(Me.txtPresentBadge, "txtPresentBadge")
        Me.txtPresentBadge.Name = "txtPresentBadge"
        Me.ttToolTip.SetToolTip(Me.txtPresentBadge, resources.GetString("txtPresentBadge.ToolTip"))
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'frmRdCustomDisplay
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdCustomDisplay"
        Me.tcCustomDisplay.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        CType(Me.nudMaxScanHistoryCount, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSmallImgSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudTextSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.groupbox1.ResumeLayout(False)
        Me.groupbox1.PerformLayout()
        CType(Me.picReaderLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.FlowLayoutPanel2.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.grpReaderGender.ResumeLayout(False)
        Me.grpReaderGender.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label81 As System.Windows.Forms.Label
    Friend WithEvents txtCustomUser As System.Windows.Forms.TextBox
    Friend WithEvents tcCustomDisplay As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents txtCustomDisplaySQL1 As System.Windows.Forms.TextBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents txtCustomDisplaySQL2 As System.Windows.Forms.TextBox
    Friend WithEvents btnCustomSQLTestSecondary As System.Windows.Forms.Button
    Friend WithEvents lblCustomSQLTest As System.Windows.Forms.Label
    Friend WithEvents btnCustomSQLDefault As System.Windows.Forms.Button
    Friend WithEvents btnCustomSQLTestPrimary As System.Windows.Forms.Button
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents txtReaderResultDisplayTime As System.Windows.Forms.TextBox
    Friend WithEvents picReaderLogo As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkReaderUseLogoFile As System.Windows.Forms.CheckBox
    Friend WithEvents btnOpenLogo As System.Windows.Forms.Button
    Friend WithEvents chkReaderDisplayImages As System.Windows.Forms.CheckBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents FlowLayoutPanel2 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents chkCustomDisplaySQL2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkCustomDisplaySQL1 As System.Windows.Forms.CheckBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents txtStatusAccessGrantedEntry As System.Windows.Forms.TextBox
    Friend WithEvents Label135 As System.Windows.Forms.Label
    Friend WithEvents txtStatusAccessGrantedExit As System.Windows.Forms.TextBox
    Friend WithEvents Label136 As System.Windows.Forms.Label
    Friend WithEvents txtReaderLogoHeight As System.Windows.Forms.TextBox
    Friend WithEvents lblReaderLogoHeight As System.Windows.Forms.Label
    Friend WithEvents chkTextSize As System.Windows.Forms.CheckBox
    Friend WithEvents groupbox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rdLastNameFirst As System.Windows.Forms.RadioButton
    Friend WithEvents rdFirstNameFirst As System.Windows.Forms.RadioButton
    Friend WithEvents txtStatusUserNotFound As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtStatusAccessDenied As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtStatusSoftAntiPassback As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtStatusAntiPassback As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents nudTextSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents ttToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label80 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkEnableSmallImg As System.Windows.Forms.CheckBox
    Friend WithEvents nudSmallImgSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtPresentBadge As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents nudMaxScanHistoryCount As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkMaxScanHistoryCount As System.Windows.Forms.CheckBox
    Friend WithEvents grpReaderGender As System.Windows.Forms.GroupBox
    Friend WithEvents chkReaderEnableGenderFilter As System.Windows.Forms.CheckBox
End Class
