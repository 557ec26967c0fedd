<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOpenOptionsDataManager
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
        Me.txtAddress = New System.Windows.Forms.TextBox()
        Me.lblAddress = New System.Windows.Forms.Label()
        Me.lblAPIKey = New System.Windows.Forms.Label()
        Me.txtAPIKey = New System.Windows.Forms.TextBox()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.btnTest = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnClearResults = New System.Windows.Forms.Button()
        Me.nudIncrementRecords = New System.Windows.Forms.NumericUpDown()
        Me.lblIncrementPicture = New System.Windows.Forms.Label()
        Me.nudRecordsPerThread = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnUploadUsersToOO = New System.Windows.Forms.Button()
        Me.btnFixBadges = New System.Windows.Forms.Button()
        Me.chkUseCredential = New System.Windows.Forms.CheckBox()
        Me.chkSendCredential = New System.Windows.Forms.CheckBox()
        Me.chkListBox = New System.Windows.Forms.CheckedListBox()
        Me.btnFillGroups = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtGroupIDs = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtCriteria = New System.Windows.Forms.TextBox()
        Me.chkPullActive = New System.Windows.Forms.CheckBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.CtlCustomFields1 = New DataManagerBase.ctlCustomFields()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        CType(Me.nudIncrementRecords, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRecordsPerThread, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtAddress
        '
        Me.txtAddress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAddress.Location = New System.Drawing.Point(6, 22)
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(522, 20)
        Me.txtAddress.TabIndex = 0
        '
        'lblAddress
        '
        Me.lblAddress.AutoSize = True
        Me.lblAddress.Location = New System.Drawing.Point(6, 6)
        Me.lblAddress.Name = "lblAddress"
        Me.lblAddress.Size = New System.Drawing.Size(65, 13)
        Me.lblAddress.TabIndex = 1
        Me.lblAddress.Text = "API Address"
        '
        'lblAPIKey
        '
        Me.lblAPIKey.AutoSize = True
        Me.lblAPIKey.Location = New System.Drawing.Point(6, 54)
        Me.lblAPIKey.Name = "lblAPIKey"
        Me.lblAPIKey.Size = New System.Drawing.Size(45, 13)
        Me.lblAPIKey.TabIndex = 2
        Me.lblAPIKey.Text = "API Key"
        '
        'txtAPIKey
        '
        Me.txtAPIKey.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAPIKey.Location = New System.Drawing.Point(6, 70)
        Me.txtAPIKey.Name = "txtAPIKey"
        Me.txtAPIKey.Size = New System.Drawing.Size(522, 20)
        Me.txtAPIKey.TabIndex = 3
        '
        'txtResult
        '
        Me.txtResult.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtResult.Location = New System.Drawing.Point(10, 62)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.Size = New System.Drawing.Size(522, 52)
        Me.txtResult.TabIndex = 4
        '
        'btnTest
        '
        Me.btnTest.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTest.Location = New System.Drawing.Point(19, 5)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(167, 51)
        Me.btnTest.TabIndex = 5
        Me.btnTest.Text = "Test Connect"
        Me.btnTest.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(365, 5)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(167, 51)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "Okay"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnClearResults
        '
        Me.btnClearResults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnClearResults.Location = New System.Drawing.Point(192, 5)
        Me.btnClearResults.Name = "btnClearResults"
        Me.btnClearResults.Size = New System.Drawing.Size(167, 51)
        Me.btnClearResults.TabIndex = 7
        Me.btnClearResults.Text = "Clear Results"
        Me.btnClearResults.UseVisualStyleBackColor = True
        '
        'nudIncrementRecords
        '
        Me.nudIncrementRecords.Location = New System.Drawing.Point(119, 125)
        Me.nudIncrementRecords.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudIncrementRecords.Name = "nudIncrementRecords"
        Me.nudIncrementRecords.Size = New System.Drawing.Size(152, 20)
        Me.nudIncrementRecords.TabIndex = 28
        Me.nudIncrementRecords.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'lblIncrementPicture
        '
        Me.lblIncrementPicture.AutoSize = True
        Me.lblIncrementPicture.Location = New System.Drawing.Point(8, 127)
        Me.lblIncrementPicture.Name = "lblIncrementPicture"
        Me.lblIncrementPicture.Size = New System.Drawing.Size(104, 13)
        Me.lblIncrementPicture.TabIndex = 27
        Me.lblIncrementPicture.Text = "Report Records Per:"
        Me.lblIncrementPicture.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'nudRecordsPerThread
        '
        Me.nudRecordsPerThread.Location = New System.Drawing.Point(119, 99)
        Me.nudRecordsPerThread.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudRecordsPerThread.Name = "nudRecordsPerThread"
        Me.nudRecordsPerThread.Size = New System.Drawing.Size(152, 20)
        Me.nudRecordsPerThread.TabIndex = 26
        Me.nudRecordsPerThread.Value = New Decimal(New Integer() {500, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 101)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(106, 13)
        Me.Label2.TabIndex = 25
        Me.Label2.Text = "Records Per Thread:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnUploadUsersToOO
        '
        Me.btnUploadUsersToOO.Location = New System.Drawing.Point(352, 99)
        Me.btnUploadUsersToOO.Name = "btnUploadUsersToOO"
        Me.btnUploadUsersToOO.Size = New System.Drawing.Size(167, 23)
        Me.btnUploadUsersToOO.TabIndex = 29
        Me.btnUploadUsersToOO.Text = "Upload Users to OO"
        Me.btnUploadUsersToOO.UseVisualStyleBackColor = True
        Me.btnUploadUsersToOO.Visible = False
        '
        'btnFixBadges
        '
        Me.btnFixBadges.Location = New System.Drawing.Point(352, 127)
        Me.btnFixBadges.Name = "btnFixBadges"
        Me.btnFixBadges.Size = New System.Drawing.Size(167, 23)
        Me.btnFixBadges.TabIndex = 30
        Me.btnFixBadges.Text = "Fix OO Credentials"
        Me.btnFixBadges.UseVisualStyleBackColor = True
        Me.btnFixBadges.Visible = False
        '
        'chkUseCredential
        '
        Me.chkUseCredential.AutoSize = True
        Me.chkUseCredential.Checked = True
        Me.chkUseCredential.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseCredential.Location = New System.Drawing.Point(11, 156)
        Me.chkUseCredential.Name = "chkUseCredential"
        Me.chkUseCredential.Size = New System.Drawing.Size(95, 17)
        Me.chkUseCredential.TabIndex = 31
        Me.chkUseCredential.Text = "Use Credential"
        Me.chkUseCredential.UseVisualStyleBackColor = True
        '
        'chkSendCredential
        '
        Me.chkSendCredential.AutoSize = True
        Me.chkSendCredential.Checked = True
        Me.chkSendCredential.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSendCredential.Location = New System.Drawing.Point(119, 156)
        Me.chkSendCredential.Name = "chkSendCredential"
        Me.chkSendCredential.Size = New System.Drawing.Size(101, 17)
        Me.chkSendCredential.TabIndex = 32
        Me.chkSendCredential.Text = "Send Credential"
        Me.chkSendCredential.UseVisualStyleBackColor = True
        '
        'chkListBox
        '
        Me.chkListBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkListBox.CheckOnClick = True
        Me.chkListBox.FormattingEnabled = True
        Me.chkListBox.Location = New System.Drawing.Point(6, 219)
        Me.chkListBox.Name = "chkListBox"
        Me.chkListBox.Size = New System.Drawing.Size(522, 154)
        Me.chkListBox.Sorted = True
        Me.chkListBox.TabIndex = 33
        '
        'btnFillGroups
        '
        Me.btnFillGroups.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFillGroups.Location = New System.Drawing.Point(352, 161)
        Me.btnFillGroups.Name = "btnFillGroups"
        Me.btnFillGroups.Size = New System.Drawing.Size(167, 51)
        Me.btnFillGroups.TabIndex = 34
        Me.btnFillGroups.Text = "Fill Groups"
        Me.btnFillGroups.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 176)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(254, 13)
        Me.Label1.TabIndex = 36
        Me.Label1.Text = "Groups to Use (Select No Groups will pull all Groups)"
        '
        'txtGroupIDs
        '
        Me.txtGroupIDs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtGroupIDs.Location = New System.Drawing.Point(6, 192)
        Me.txtGroupIDs.Name = "txtGroupIDs"
        Me.txtGroupIDs.Size = New System.Drawing.Size(338, 20)
        Me.txtGroupIDs.TabIndex = 35
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 378)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(124, 13)
        Me.Label3.TabIndex = 38
        Me.Label3.Text = "Criteria For Users Search"
        '
        'txtCriteria
        '
        Me.txtCriteria.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCriteria.Location = New System.Drawing.Point(3, 394)
        Me.txtCriteria.Name = "txtCriteria"
        Me.txtCriteria.Size = New System.Drawing.Size(525, 20)
        Me.txtCriteria.TabIndex = 37
        '
        'chkPullActive
        '
        Me.chkPullActive.AutoSize = True
        Me.chkPullActive.Location = New System.Drawing.Point(226, 156)
        Me.chkPullActive.Name = "chkPullActive"
        Me.chkPullActive.Size = New System.Drawing.Size(101, 17)
        Me.chkPullActive.TabIndex = 39
        Me.chkPullActive.Text = "Pull Active Field"
        Me.chkPullActive.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(546, 446)
        Me.TabControl1.TabIndex = 40
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.chkPullActive)
        Me.TabPage1.Controls.Add(Me.txtCriteria)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.txtAddress)
        Me.TabPage1.Controls.Add(Me.lblAddress)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.lblAPIKey)
        Me.TabPage1.Controls.Add(Me.txtGroupIDs)
        Me.TabPage1.Controls.Add(Me.txtAPIKey)
        Me.TabPage1.Controls.Add(Me.btnFillGroups)
        Me.TabPage1.Controls.Add(Me.chkListBox)
        Me.TabPage1.Controls.Add(Me.chkSendCredential)
        Me.TabPage1.Controls.Add(Me.chkUseCredential)
        Me.TabPage1.Controls.Add(Me.btnFixBadges)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.btnUploadUsersToOO)
        Me.TabPage1.Controls.Add(Me.nudRecordsPerThread)
        Me.TabPage1.Controls.Add(Me.nudIncrementRecords)
        Me.TabPage1.Controls.Add(Me.lblIncrementPicture)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(538, 420)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "General"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.CtlCustomFields1)
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(538, 420)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Data Mappings"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'CtlCustomFields1
        '
        Me.CtlCustomFields1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CtlCustomFields1.Location = New System.Drawing.Point(0, 24)
        Me.CtlCustomFields1.Name = "CtlCustomFields1"
        Me.CtlCustomFields1.Size = New System.Drawing.Size(538, 396)
        Me.CtlCustomFields1.TabIndex = 131
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(0, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Padding = New System.Windows.Forms.Padding(3, 3, 3, 8)
        Me.Label4.Size = New System.Drawing.Size(140, 24)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Mapped Custom Fields"
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.txtResult)
        Me.pnlBottom.Controls.Add(Me.btnOK)
        Me.pnlBottom.Controls.Add(Me.btnClearResults)
        Me.pnlBottom.Controls.Add(Me.btnTest)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 446)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(546, 117)
        Me.pnlBottom.TabIndex = 40
        '
        'frmOpenOptionsDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(546, 563)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.pnlBottom)
        Me.Name = "frmOpenOptionsDataManager"
        Me.ShowIcon = False
        Me.Text = "Open Options Data Manager"
        CType(Me.nudIncrementRecords, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRecordsPerThread, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlBottom.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblAddress As System.Windows.Forms.Label
    Friend WithEvents lblAPIKey As System.Windows.Forms.Label
    Friend WithEvents txtAPIKey As System.Windows.Forms.TextBox
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
    Friend WithEvents btnTest As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnClearResults As System.Windows.Forms.Button
    Friend WithEvents nudIncrementRecords As System.Windows.Forms.NumericUpDown
    Private WithEvents lblIncrementPicture As System.Windows.Forms.Label
    Friend WithEvents nudRecordsPerThread As System.Windows.Forms.NumericUpDown
    Private WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnUploadUsersToOO As System.Windows.Forms.Button
    Friend WithEvents btnFixBadges As System.Windows.Forms.Button
    Friend WithEvents chkUseCredential As System.Windows.Forms.CheckBox
    Friend WithEvents chkSendCredential As System.Windows.Forms.CheckBox
    Friend WithEvents chkListBox As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnFillGroups As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtGroupIDs As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtCriteria As System.Windows.Forms.TextBox
    Friend WithEvents chkPullActive As System.Windows.Forms.CheckBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents CtlCustomFields1 As DataManagerBase.ctlCustomFields
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
End Class
