namespace CCURE9000RESTDataManager
{
    partial class frmCCURE9000RESTSetup
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmCCURE9000RESTSetup));
            this.backgroundWorker1 = new System.ComponentModel.BackgroundWorker();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.label1 = new System.Windows.Forms.Label();
            this.lblUDF = new System.Windows.Forms.Label();
            this.btnCustomMappingOK = new System.Windows.Forms.Button();
            this.ctlCCURE9000RestUDFs = new DataManagerBase.ctlCustomFields();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.chkTrimCHUID = new System.Windows.Forms.CheckBox();
            this.cbShowPassword = new System.Windows.Forms.CheckBox();
            this.cbUseV2Notifications = new System.Windows.Forms.CheckBox();
            this.btnTestConnector = new System.Windows.Forms.Button();
            this.cbUseHTTPS = new System.Windows.Forms.CheckBox();
            this.cboClientVersion = new System.Windows.Forms.ComboBox();
            this.numConnectorPort = new System.Windows.Forms.NumericUpDown();
            this.lblConnectorPort = new System.Windows.Forms.Label();
            this.lblStatus = new System.Windows.Forms.Label();
            this.txtAdditionalUDFForBadge = new System.Windows.Forms.TextBox();
            this.txtReaderfilter = new System.Windows.Forms.TextBox();
            this.txtDoorFilter = new System.Windows.Forms.TextBox();
            this.txtClearanceGroup = new System.Windows.Forms.TextBox();
            this.txtConnectorServer = new System.Windows.Forms.TextBox();
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.txtUsername = new System.Windows.Forms.TextBox();
            this.txtServer = new System.Windows.Forms.TextBox();
            this.lblAdditionalUDF = new System.Windows.Forms.Label();
            this.cbSplitSync = new System.Windows.Forms.CheckBox();
            this.cbMapVisitor = new System.Windows.Forms.CheckBox();
            this.lblReaderFilter = new System.Windows.Forms.Label();
            this.lblDoorFilter = new System.Windows.Forms.Label();
            this.cboUserProfiles = new System.Windows.Forms.ComboBox();
            this.lblClearance = new System.Windows.Forms.Label();
            this.cbEnablePagination = new System.Windows.Forms.CheckBox();
            this.cbIgnoreDisabled = new System.Windows.Forms.CheckBox();
            this.cbUseCHUID = new System.Windows.Forms.CheckBox();
            this.lblConnectorServer = new System.Windows.Forms.Label();
            this.lblConnector = new System.Windows.Forms.Label();
            this.cbPersonnelTypeForCompany = new System.Windows.Forms.CheckBox();
            this.lblJournalHours = new System.Windows.Forms.Label();
            this.numJournalHours = new System.Windows.Forms.NumericUpDown();
            this.lblPageSize = new System.Windows.Forms.Label();
            this.numPageSize = new System.Windows.Forms.NumericUpDown();
            this.lblActions = new System.Windows.Forms.Label();
            this.lblOptions = new System.Windows.Forms.Label();
            this.lblCCURELogin = new System.Windows.Forms.Label();
            this.lblClientVersion = new System.Windows.Forms.Label();
            this.lblPassword = new System.Windows.Forms.Label();
            this.lblUserName = new System.Windows.Forms.Label();
            this.lblServer = new System.Windows.Forms.Label();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnDefaults = new System.Windows.Forms.Button();
            this.btnTestClient = new System.Windows.Forms.Button();
            this.cbDownloadPictures = new System.Windows.Forms.CheckBox();
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.label2 = new System.Windows.Forms.Label();
            this.nudKeepAliveMinutes = new System.Windows.Forms.NumericUpDown();
            this.tabPage2.SuspendLayout();
            this.tabPage1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numConnectorPort)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numJournalHours)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numPageSize)).BeginInit();
            this.tabControl1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudKeepAliveMinutes)).BeginInit();
            this.SuspendLayout();
            // 
            // tabPage2
            // 
            this.tabPage2.Controls.Add(this.label1);
            this.tabPage2.Controls.Add(this.lblUDF);
            this.tabPage2.Controls.Add(this.btnCustomMappingOK);
            this.tabPage2.Controls.Add(this.ctlCCURE9000RestUDFs);
            this.tabPage2.Location = new System.Drawing.Point(4, 22);
            this.tabPage2.Margin = new System.Windows.Forms.Padding(2);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new System.Windows.Forms.Padding(2);
            this.tabPage2.Size = new System.Drawing.Size(751, 557);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Text = "Custom Mapping";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(6, 233);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(350, 13);
            this.label1.TabIndex = 37;
            this.label1.Text = "For CCURE User UDFs, enter \"UDF__{FieldName}_\" as the source field.";
            // 
            // lblUDF
            // 
            this.lblUDF.AutoSize = true;
            this.lblUDF.Location = new System.Drawing.Point(6, 206);
            this.lblUDF.Name = "lblUDF";
            this.lblUDF.Size = new System.Drawing.Size(389, 13);
            this.lblUDF.TabIndex = 36;
            this.lblUDF.Text = "The source field need to match the field name returned in the CCURE REST API.";
            // 
            // btnCustomMappingOK
            // 
            this.btnCustomMappingOK.Location = new System.Drawing.Point(327, 262);
            this.btnCustomMappingOK.Margin = new System.Windows.Forms.Padding(2);
            this.btnCustomMappingOK.Name = "btnCustomMappingOK";
            this.btnCustomMappingOK.Size = new System.Drawing.Size(97, 37);
            this.btnCustomMappingOK.TabIndex = 35;
            this.btnCustomMappingOK.Text = "OK";
            this.btnCustomMappingOK.UseVisualStyleBackColor = true;
            this.btnCustomMappingOK.Click += new System.EventHandler(this.btnCustomMappingOK_Click);
            // 
            // ctlCCURE9000RestUDFs
            // 
            this.ctlCCURE9000RestUDFs.Location = new System.Drawing.Point(6, 6);
            this.ctlCCURE9000RestUDFs.Name = "ctlCCURE9000RestUDFs";
            this.ctlCCURE9000RestUDFs.Size = new System.Drawing.Size(418, 193);
            this.ctlCCURE9000RestUDFs.TabIndex = 0;
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.label2);
            this.tabPage1.Controls.Add(this.nudKeepAliveMinutes);
            this.tabPage1.Controls.Add(this.chkTrimCHUID);
            this.tabPage1.Controls.Add(this.cbShowPassword);
            this.tabPage1.Controls.Add(this.cbUseV2Notifications);
            this.tabPage1.Controls.Add(this.btnTestConnector);
            this.tabPage1.Controls.Add(this.cbUseHTTPS);
            this.tabPage1.Controls.Add(this.cboClientVersion);
            this.tabPage1.Controls.Add(this.numConnectorPort);
            this.tabPage1.Controls.Add(this.lblConnectorPort);
            this.tabPage1.Controls.Add(this.lblStatus);
            this.tabPage1.Controls.Add(this.txtAdditionalUDFForBadge);
            this.tabPage1.Controls.Add(this.txtReaderfilter);
            this.tabPage1.Controls.Add(this.txtDoorFilter);
            this.tabPage1.Controls.Add(this.txtClearanceGroup);
            this.tabPage1.Controls.Add(this.txtConnectorServer);
            this.tabPage1.Controls.Add(this.txtPassword);
            this.tabPage1.Controls.Add(this.txtUsername);
            this.tabPage1.Controls.Add(this.txtServer);
            this.tabPage1.Controls.Add(this.lblAdditionalUDF);
            this.tabPage1.Controls.Add(this.cbSplitSync);
            this.tabPage1.Controls.Add(this.cbMapVisitor);
            this.tabPage1.Controls.Add(this.lblReaderFilter);
            this.tabPage1.Controls.Add(this.lblDoorFilter);
            this.tabPage1.Controls.Add(this.cboUserProfiles);
            this.tabPage1.Controls.Add(this.lblClearance);
            this.tabPage1.Controls.Add(this.cbEnablePagination);
            this.tabPage1.Controls.Add(this.cbIgnoreDisabled);
            this.tabPage1.Controls.Add(this.cbUseCHUID);
            this.tabPage1.Controls.Add(this.lblConnectorServer);
            this.tabPage1.Controls.Add(this.lblConnector);
            this.tabPage1.Controls.Add(this.cbPersonnelTypeForCompany);
            this.tabPage1.Controls.Add(this.lblJournalHours);
            this.tabPage1.Controls.Add(this.numJournalHours);
            this.tabPage1.Controls.Add(this.lblPageSize);
            this.tabPage1.Controls.Add(this.numPageSize);
            this.tabPage1.Controls.Add(this.lblActions);
            this.tabPage1.Controls.Add(this.lblOptions);
            this.tabPage1.Controls.Add(this.lblCCURELogin);
            this.tabPage1.Controls.Add(this.lblClientVersion);
            this.tabPage1.Controls.Add(this.lblPassword);
            this.tabPage1.Controls.Add(this.lblUserName);
            this.tabPage1.Controls.Add(this.lblServer);
            this.tabPage1.Controls.Add(this.btnOK);
            this.tabPage1.Controls.Add(this.btnDefaults);
            this.tabPage1.Controls.Add(this.btnTestClient);
            this.tabPage1.Controls.Add(this.cbDownloadPictures);
            this.tabPage1.Location = new System.Drawing.Point(4, 22);
            this.tabPage1.Margin = new System.Windows.Forms.Padding(2);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(2);
            this.tabPage1.Size = new System.Drawing.Size(751, 557);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Text = "Setup";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // chkTrimCHUID
            // 
            this.chkTrimCHUID.AutoSize = true;
            this.chkTrimCHUID.Location = new System.Drawing.Point(515, 104);
            this.chkTrimCHUID.Margin = new System.Windows.Forms.Padding(2);
            this.chkTrimCHUID.Name = "chkTrimCHUID";
            this.chkTrimCHUID.Size = new System.Drawing.Size(83, 17);
            this.chkTrimCHUID.TabIndex = 144;
            this.chkTrimCHUID.Text = "Trim CHUID";
            this.toolTip1.SetToolTip(this.chkTrimCHUID, "When enabled, the badge number will match the CHUID with leading zeroes trimmed. When disabled, all relevant CHUID data based on the CHUID Format length is stored.");
            this.chkTrimCHUID.UseVisualStyleBackColor = true;
            // 
            // cbShowPassword
            // 
            this.cbShowPassword.AutoSize = true;
            this.cbShowPassword.Location = new System.Drawing.Point(204, 133);
            this.cbShowPassword.Name = "cbShowPassword";
            this.cbShowPassword.Size = new System.Drawing.Size(102, 17);
            this.cbShowPassword.TabIndex = 143;
            this.cbShowPassword.Text = "Show Password";
            this.cbShowPassword.UseVisualStyleBackColor = true;
            this.cbShowPassword.CheckedChanged += new System.EventHandler(this.cbShowPassword_CheckedChanged);
            // 
            // cbUseV2Notifications
            // 
            this.cbUseV2Notifications.AutoSize = true;
            this.cbUseV2Notifications.Location = new System.Drawing.Point(515, 130);
            this.cbUseV2Notifications.Name = "cbUseV2Notifications";
            this.cbUseV2Notifications.Size = new System.Drawing.Size(122, 17);
            this.cbUseV2Notifications.TabIndex = 142;
            this.cbUseV2Notifications.Text = "Use V2 Notifications";
            this.cbUseV2Notifications.UseVisualStyleBackColor = true;
            // 
            // btnTestConnector
            // 
            this.btnTestConnector.Location = new System.Drawing.Point(27, 348);
            this.btnTestConnector.Name = "btnTestConnector";
            this.btnTestConnector.Size = new System.Drawing.Size(97, 37);
            this.btnTestConnector.TabIndex = 141;
            this.btnTestConnector.Text = "Test Connector";
            this.btnTestConnector.UseVisualStyleBackColor = true;
            this.btnTestConnector.Click += new System.EventHandler(this.btnTestConnector_Click);
            // 
            // cbUseHTTPS
            // 
            this.cbUseHTTPS.AutoSize = true;
            this.cbUseHTTPS.Location = new System.Drawing.Point(93, 133);
            this.cbUseHTTPS.Name = "cbUseHTTPS";
            this.cbUseHTTPS.Size = new System.Drawing.Size(84, 17);
            this.cbUseHTTPS.TabIndex = 140;
            this.cbUseHTTPS.Text = "Use HTTPS";
            this.cbUseHTTPS.UseVisualStyleBackColor = true;
            // 
            // cboClientVersion
            // 
            this.cboClientVersion.FormattingEnabled = true;
            this.cboClientVersion.Items.AddRange(new object[] {
            "3.00"});
            this.cboClientVersion.Location = new System.Drawing.Point(93, 152);
            this.cboClientVersion.Name = "cboClientVersion";
            this.cboClientVersion.Size = new System.Drawing.Size(213, 21);
            this.cboClientVersion.TabIndex = 139;
            // 
            // numConnectorPort
            // 
            this.numConnectorPort.Increment = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.numConnectorPort.Location = new System.Drawing.Point(82, 244);
            this.numConnectorPort.Maximum = new decimal(new int[] {
            65535,
            0,
            0,
            0});
            this.numConnectorPort.Name = "numConnectorPort";
            this.numConnectorPort.Size = new System.Drawing.Size(224, 20);
            this.numConnectorPort.TabIndex = 138;
            this.numConnectorPort.Value = new decimal(new int[] {
            5000,
            0,
            0,
            0});
            // 
            // lblConnectorPort
            // 
            this.lblConnectorPort.AutoSize = true;
            this.lblConnectorPort.Location = new System.Drawing.Point(14, 247);
            this.lblConnectorPort.Name = "lblConnectorPort";
            this.lblConnectorPort.Size = new System.Drawing.Size(29, 13);
            this.lblConnectorPort.TabIndex = 137;
            this.lblConnectorPort.Text = "Port:";
            // 
            // lblStatus
            // 
            this.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.lblStatus.Location = new System.Drawing.Point(2, 400);
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new System.Drawing.Size(747, 155);
            this.lblStatus.TabIndex = 136;
            this.lblStatus.Text = "Status";
            // 
            // txtAdditionalUDFForBadge
            // 
            this.txtAdditionalUDFForBadge.Location = new System.Drawing.Point(512, 255);
            this.txtAdditionalUDFForBadge.Name = "txtAdditionalUDFForBadge";
            this.txtAdditionalUDFForBadge.Size = new System.Drawing.Size(141, 20);
            this.txtAdditionalUDFForBadge.TabIndex = 134;
            // 
            // txtReaderfilter
            // 
            this.txtReaderfilter.Location = new System.Drawing.Point(512, 303);
            this.txtReaderfilter.Name = "txtReaderfilter";
            this.txtReaderfilter.Size = new System.Drawing.Size(141, 20);
            this.txtReaderfilter.TabIndex = 91;
            // 
            // txtDoorFilter
            // 
            this.txtDoorFilter.Location = new System.Drawing.Point(512, 279);
            this.txtDoorFilter.Name = "txtDoorFilter";
            this.txtDoorFilter.Size = new System.Drawing.Size(141, 20);
            this.txtDoorFilter.TabIndex = 89;
            // 
            // txtClearanceGroup
            // 
            this.txtClearanceGroup.Location = new System.Drawing.Point(326, 350);
            this.txtClearanceGroup.Name = "txtClearanceGroup";
            this.txtClearanceGroup.Size = new System.Drawing.Size(159, 20);
            this.txtClearanceGroup.TabIndex = 74;
            // 
            // txtConnectorServer
            // 
            this.txtConnectorServer.Location = new System.Drawing.Point(82, 205);
            this.txtConnectorServer.Margin = new System.Windows.Forms.Padding(2);
            this.txtConnectorServer.Name = "txtConnectorServer";
            this.txtConnectorServer.Size = new System.Drawing.Size(224, 20);
            this.txtConnectorServer.TabIndex = 60;
            // 
            // txtPassword
            // 
            this.txtPassword.Location = new System.Drawing.Point(93, 108);
            this.txtPassword.Margin = new System.Windows.Forms.Padding(2);
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.PasswordChar = '*';
            this.txtPassword.Size = new System.Drawing.Size(213, 20);
            this.txtPassword.TabIndex = 30;
            // 
            // txtUsername
            // 
            this.txtUsername.Location = new System.Drawing.Point(93, 82);
            this.txtUsername.Margin = new System.Windows.Forms.Padding(2);
            this.txtUsername.Name = "txtUsername";
            this.txtUsername.Size = new System.Drawing.Size(213, 20);
            this.txtUsername.TabIndex = 29;
            // 
            // txtServer
            // 
            this.txtServer.Location = new System.Drawing.Point(93, 53);
            this.txtServer.Margin = new System.Windows.Forms.Padding(2);
            this.txtServer.Name = "txtServer";
            this.txtServer.Size = new System.Drawing.Size(213, 20);
            this.txtServer.TabIndex = 28;
            // 
            // lblAdditionalUDF
            // 
            this.lblAdditionalUDF.AutoSize = true;
            this.lblAdditionalUDF.Location = new System.Drawing.Point(326, 258);
            this.lblAdditionalUDF.Name = "lblAdditionalUDF";
            this.lblAdditionalUDF.Size = new System.Drawing.Size(127, 13);
            this.lblAdditionalUDF.TabIndex = 133;
            this.lblAdditionalUDF.Text = "Additional UDF for Badge";
            // 
            // cbSplitSync
            // 
            this.cbSplitSync.AutoSize = true;
            this.cbSplitSync.Location = new System.Drawing.Point(329, 156);
            this.cbSplitSync.Name = "cbSplitSync";
            this.cbSplitSync.Size = new System.Drawing.Size(105, 17);
            this.cbSplitSync.TabIndex = 132;
            this.cbSplitSync.Text = "Split Group Sync";
            this.cbSplitSync.UseVisualStyleBackColor = true;
            // 
            // cbMapVisitor
            // 
            this.cbMapVisitor.AutoSize = true;
            this.cbMapVisitor.Location = new System.Drawing.Point(515, 78);
            this.cbMapVisitor.Margin = new System.Windows.Forms.Padding(2);
            this.cbMapVisitor.Name = "cbMapVisitor";
            this.cbMapVisitor.Size = new System.Drawing.Size(108, 17);
            this.cbMapVisitor.TabIndex = 92;
            this.cbMapVisitor.Text = "Map Visitor Fields";
            this.cbMapVisitor.UseVisualStyleBackColor = true;
            // 
            // lblReaderFilter
            // 
            this.lblReaderFilter.AutoSize = true;
            this.lblReaderFilter.Location = new System.Drawing.Point(326, 306);
            this.lblReaderFilter.Name = "lblReaderFilter";
            this.lblReaderFilter.Size = new System.Drawing.Size(149, 13);
            this.lblReaderFilter.TabIndex = 90;
            this.lblReaderFilter.Text = "Filter Readers with Name Only";
            // 
            // lblDoorFilter
            // 
            this.lblDoorFilter.AutoSize = true;
            this.lblDoorFilter.Location = new System.Drawing.Point(326, 282);
            this.lblDoorFilter.Name = "lblDoorFilter";
            this.lblDoorFilter.Size = new System.Drawing.Size(137, 13);
            this.lblDoorFilter.TabIndex = 88;
            this.lblDoorFilter.Text = "Filter Doors with Name Only";
            // 
            // cboUserProfiles
            // 
            this.cboUserProfiles.FormattingEnabled = true;
            this.cboUserProfiles.Location = new System.Drawing.Point(512, 349);
            this.cboUserProfiles.Name = "cboUserProfiles";
            this.cboUserProfiles.Size = new System.Drawing.Size(141, 21);
            this.cboUserProfiles.TabIndex = 75;
            this.cboUserProfiles.Tag = "qq";
            // 
            // lblClearance
            // 
            this.lblClearance.AutoSize = true;
            this.lblClearance.Location = new System.Drawing.Point(326, 330);
            this.lblClearance.Name = "lblClearance";
            this.lblClearance.Size = new System.Drawing.Size(175, 13);
            this.lblClearance.TabIndex = 73;
            this.lblClearance.Text = "Set Clearance Group to User Profile";
            // 
            // cbEnablePagination
            // 
            this.cbEnablePagination.AutoSize = true;
            this.cbEnablePagination.Location = new System.Drawing.Point(515, 52);
            this.cbEnablePagination.Margin = new System.Windows.Forms.Padding(2);
            this.cbEnablePagination.Name = "cbEnablePagination";
            this.cbEnablePagination.Size = new System.Drawing.Size(138, 17);
            this.cbEnablePagination.TabIndex = 64;
            this.cbEnablePagination.Text = "Enable Data Pagination";
            this.cbEnablePagination.UseVisualStyleBackColor = true;
            // 
            // cbIgnoreDisabled
            // 
            this.cbIgnoreDisabled.AutoSize = true;
            this.cbIgnoreDisabled.Location = new System.Drawing.Point(329, 130);
            this.cbIgnoreDisabled.Margin = new System.Windows.Forms.Padding(2);
            this.cbIgnoreDisabled.Name = "cbIgnoreDisabled";
            this.cbIgnoreDisabled.Size = new System.Drawing.Size(150, 17);
            this.cbIgnoreDisabled.TabIndex = 63;
            this.cbIgnoreDisabled.Text = "Ignore Disabled Personnel";
            this.cbIgnoreDisabled.UseVisualStyleBackColor = true;
            // 
            // cbUseCHUID
            // 
            this.cbUseCHUID.AutoSize = true;
            this.cbUseCHUID.Location = new System.Drawing.Point(329, 104);
            this.cbUseCHUID.Margin = new System.Windows.Forms.Padding(2);
            this.cbUseCHUID.Name = "cbUseCHUID";
            this.cbUseCHUID.Size = new System.Drawing.Size(131, 17);
            this.cbUseCHUID.TabIndex = 62;
            this.cbUseCHUID.Text = "Use CHUID for Badge";
            this.cbUseCHUID.UseVisualStyleBackColor = true;
            // 
            // lblConnectorServer
            // 
            this.lblConnectorServer.AutoSize = true;
            this.lblConnectorServer.Location = new System.Drawing.Point(14, 208);
            this.lblConnectorServer.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lblConnectorServer.Name = "lblConnectorServer";
            this.lblConnectorServer.Size = new System.Drawing.Size(54, 13);
            this.lblConnectorServer.TabIndex = 61;
            this.lblConnectorServer.Text = "Server IP:";
            // 
            // lblConnector
            // 
            this.lblConnector.AutoSize = true;
            this.lblConnector.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblConnector.Location = new System.Drawing.Point(14, 179);
            this.lblConnector.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lblConnector.Name = "lblConnector";
            this.lblConnector.Size = new System.Drawing.Size(198, 17);
            this.lblConnector.TabIndex = 59;
            this.lblConnector.Text = "CCURE Connector Service";
            // 
            // cbPersonnelTypeForCompany
            // 
            this.cbPersonnelTypeForCompany.AutoSize = true;
            this.cbPersonnelTypeForCompany.Location = new System.Drawing.Point(329, 78);
            this.cbPersonnelTypeForCompany.Margin = new System.Windows.Forms.Padding(2);
            this.cbPersonnelTypeForCompany.Name = "cbPersonnelTypeForCompany";
            this.cbPersonnelTypeForCompany.Size = new System.Drawing.Size(165, 17);
            this.cbPersonnelTypeForCompany.TabIndex = 50;
            this.cbPersonnelTypeForCompany.Text = "Personnel Type For Company";
            this.cbPersonnelTypeForCompany.UseVisualStyleBackColor = true;
            // 
            // lblJournalHours
            // 
            this.lblJournalHours.AutoSize = true;
            this.lblJournalHours.Location = new System.Drawing.Point(326, 234);
            this.lblJournalHours.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lblJournalHours.Name = "lblJournalHours";
            this.lblJournalHours.Size = new System.Drawing.Size(153, 13);
            this.lblJournalHours.TabIndex = 49;
            this.lblJournalHours.Text = "Hours of Journal Activity to Pull";
            // 
            // numJournalHours
            // 
            this.numJournalHours.Location = new System.Drawing.Point(515, 231);
            this.numJournalHours.Margin = new System.Windows.Forms.Padding(2);
            this.numJournalHours.Maximum = new decimal(new int[] {
            336,
            0,
            0,
            0});
            this.numJournalHours.Name = "numJournalHours";
            this.numJournalHours.Size = new System.Drawing.Size(138, 20);
            this.numJournalHours.TabIndex = 48;
            this.numJournalHours.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
            // 
            // lblPageSize
            // 
            this.lblPageSize.AutoSize = true;
            this.lblPageSize.Location = new System.Drawing.Point(326, 186);
            this.lblPageSize.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lblPageSize.Name = "lblPageSize";
            this.lblPageSize.Size = new System.Drawing.Size(80, 13);
            this.lblPageSize.TabIndex = 47;
            this.lblPageSize.Text = "Pagination Size";
            // 
            // numPageSize
            // 
            this.numPageSize.Location = new System.Drawing.Point(515, 183);
            this.numPageSize.Margin = new System.Windows.Forms.Padding(2);
            this.numPageSize.Maximum = new decimal(new int[] {
            10000,
            0,
            0,
            0});
            this.numPageSize.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numPageSize.Name = "numPageSize";
            this.numPageSize.Size = new System.Drawing.Size(138, 20);
            this.numPageSize.TabIndex = 46;
            this.numPageSize.Value = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            // 
            // lblActions
            // 
            this.lblActions.AutoSize = true;
            this.lblActions.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblActions.Location = new System.Drawing.Point(14, 272);
            this.lblActions.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lblActions.Name = "lblActions";
            this.lblActions.Size = new System.Drawing.Size(61, 17);
            this.lblActions.TabIndex = 45;
            this.lblActions.Text = "Actions";
            // 
            // lblOptions
            // 
            this.lblOptions.AutoSize = true;
            this.lblOptions.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblOptions.Location = new System.Drawing.Point(326, 15);
            this.lblOptions.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lblOptions.Name = "lblOptions";
            this.lblOptions.Size = new System.Drawing.Size(64, 17);
            this.lblOptions.TabIndex = 44;
            this.lblOptions.Text = "Options";
            // 
            // lblCCURELogin
            // 
            this.lblCCURELogin.AutoSize = true;
            this.lblCCURELogin.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblCCURELogin.Location = new System.Drawing.Point(14, 15);
            this.lblCCURELogin.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lblCCURELogin.Name = "lblCCURELogin";
            this.lblCCURELogin.Size = new System.Drawing.Size(151, 17);
            this.lblCCURELogin.TabIndex = 43;
            this.lblCCURELogin.Text = "CCURE Client Login";
            // 
            // lblClientVersion
            // 
            this.lblClientVersion.AutoSize = true;
            this.lblClientVersion.Location = new System.Drawing.Point(14, 155);
            this.lblClientVersion.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lblClientVersion.Name = "lblClientVersion";
            this.lblClientVersion.Size = new System.Drawing.Size(74, 13);
            this.lblClientVersion.TabIndex = 41;
            this.lblClientVersion.Text = "Client Version:";
            // 
            // lblPassword
            // 
            this.lblPassword.AutoSize = true;
            this.lblPassword.Location = new System.Drawing.Point(14, 110);
            this.lblPassword.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lblPassword.Name = "lblPassword";
            this.lblPassword.Size = new System.Drawing.Size(56, 13);
            this.lblPassword.TabIndex = 37;
            this.lblPassword.Text = "Password:";
            // 
            // lblUserName
            // 
            this.lblUserName.AutoSize = true;
            this.lblUserName.Location = new System.Drawing.Point(14, 83);
            this.lblUserName.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lblUserName.Name = "lblUserName";
            this.lblUserName.Size = new System.Drawing.Size(63, 13);
            this.lblUserName.TabIndex = 36;
            this.lblUserName.Text = "User Name:";
            // 
            // lblServer
            // 
            this.lblServer.AutoSize = true;
            this.lblServer.Location = new System.Drawing.Point(14, 56);
            this.lblServer.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lblServer.Name = "lblServer";
            this.lblServer.Size = new System.Drawing.Size(54, 13);
            this.lblServer.TabIndex = 35;
            this.lblServer.Text = "Server IP:";
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(179, 300);
            this.btnOK.Margin = new System.Windows.Forms.Padding(2);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(97, 37);
            this.btnOK.TabIndex = 34;
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnDefaults
            // 
            this.btnDefaults.Location = new System.Drawing.Point(179, 348);
            this.btnDefaults.Margin = new System.Windows.Forms.Padding(2);
            this.btnDefaults.Name = "btnDefaults";
            this.btnDefaults.Size = new System.Drawing.Size(97, 37);
            this.btnDefaults.TabIndex = 33;
            this.btnDefaults.Text = "Defaults";
            this.btnDefaults.UseVisualStyleBackColor = true;
            this.btnDefaults.Click += new System.EventHandler(this.btnDefaults_Click);
            // 
            // btnTestClient
            // 
            this.btnTestClient.Location = new System.Drawing.Point(27, 300);
            this.btnTestClient.Margin = new System.Windows.Forms.Padding(2);
            this.btnTestClient.Name = "btnTestClient";
            this.btnTestClient.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btnTestClient.Size = new System.Drawing.Size(97, 37);
            this.btnTestClient.TabIndex = 32;
            this.btnTestClient.Text = "Test Client";
            this.btnTestClient.UseVisualStyleBackColor = true;
            this.btnTestClient.Click += new System.EventHandler(this.btnTestClient_Click);
            // 
            // cbDownloadPictures
            // 
            this.cbDownloadPictures.AutoSize = true;
            this.cbDownloadPictures.Location = new System.Drawing.Point(329, 52);
            this.cbDownloadPictures.Margin = new System.Windows.Forms.Padding(2);
            this.cbDownloadPictures.Name = "cbDownloadPictures";
            this.cbDownloadPictures.Size = new System.Drawing.Size(115, 17);
            this.cbDownloadPictures.TabIndex = 31;
            this.cbDownloadPictures.Text = "Download Pictures";
            this.cbDownloadPictures.UseVisualStyleBackColor = true;
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabPage1);
            this.tabControl1.Controls.Add(this.tabPage2);
            this.tabControl1.Location = new System.Drawing.Point(1, 1);
            this.tabControl1.Margin = new System.Windows.Forms.Padding(2);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(759, 583);
            this.tabControl1.TabIndex = 0;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(326, 210);
            this.label2.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(124, 13);
            this.label2.TabIndex = 146;
            this.label2.Text = "Keep Events Alive (mins)";
            // 
            // nudKeepAliveMinutes
            // 
            this.nudKeepAliveMinutes.Location = new System.Drawing.Point(515, 207);
            this.nudKeepAliveMinutes.Margin = new System.Windows.Forms.Padding(2);
            this.nudKeepAliveMinutes.Maximum = new decimal(new int[] {
            100000,
            0,
            0,
            0});
            this.nudKeepAliveMinutes.Name = "nudKeepAliveMinutes";
            this.nudKeepAliveMinutes.Size = new System.Drawing.Size(138, 20);
            this.nudKeepAliveMinutes.TabIndex = 145;
            this.nudKeepAliveMinutes.Value = new decimal(new int[] {
            60,
            0,
            0,
            0});
            // 
            // frmCCURE9000RESTSetup
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(771, 595);
            this.Controls.Add(this.tabControl1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(2);
            this.Name = "frmCCURE9000RESTSetup";
            this.Text = "CCURE9000REST Data Manager Setup";
            this.Load += new System.EventHandler(this.frmCCURE9000RestSetup_Load);
            this.tabPage2.ResumeLayout(false);
            this.tabPage2.PerformLayout();
            this.tabPage1.ResumeLayout(false);
            this.tabPage1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numConnectorPort)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numJournalHours)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numPageSize)).EndInit();
            this.tabControl1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.nudKeepAliveMinutes)).EndInit();
            this.ResumeLayout(false);
        }

        private System.ComponentModel.BackgroundWorker backgroundWorker1;
        private System.Windows.Forms.TabPage tabPage2;
        private DataManagerBase.ctlCustomFields ctlCCURE9000RestUDFs;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.CheckBox cbShowPassword;
        internal System.Windows.Forms.CheckBox cbUseV2Notifications;
        private System.Windows.Forms.Button btnTestConnector;
        private System.Windows.Forms.CheckBox cbUseHTTPS;
        private System.Windows.Forms.ComboBox cboClientVersion;
        private System.Windows.Forms.NumericUpDown numConnectorPort;
        private System.Windows.Forms.Label lblConnectorPort;
        internal System.Windows.Forms.Label lblStatus;
        internal System.Windows.Forms.TextBox txtAdditionalUDFForBadge;
        internal System.Windows.Forms.TextBox txtReaderfilter;
        internal System.Windows.Forms.TextBox txtDoorFilter;
        internal System.Windows.Forms.TextBox txtClearanceGroup;
        private System.Windows.Forms.TextBox txtConnectorServer;
        private System.Windows.Forms.TextBox txtPassword;
        private System.Windows.Forms.TextBox txtUsername;
        private System.Windows.Forms.TextBox txtServer;
        internal System.Windows.Forms.Label lblAdditionalUDF;
        internal System.Windows.Forms.CheckBox cbSplitSync;
        private System.Windows.Forms.CheckBox cbMapVisitor;
        internal System.Windows.Forms.Label lblReaderFilter;
        internal System.Windows.Forms.Label lblDoorFilter;
        internal System.Windows.Forms.ComboBox cboUserProfiles;
        internal System.Windows.Forms.Label lblClearance;
        private System.Windows.Forms.CheckBox cbEnablePagination;
        private System.Windows.Forms.CheckBox cbIgnoreDisabled;
        private System.Windows.Forms.CheckBox cbUseCHUID;
        private System.Windows.Forms.Label lblConnectorServer;
        private System.Windows.Forms.Label lblConnector;
        private System.Windows.Forms.CheckBox cbPersonnelTypeForCompany;
        private System.Windows.Forms.Label lblJournalHours;
        private System.Windows.Forms.NumericUpDown numJournalHours;
        private System.Windows.Forms.Label lblPageSize;
        private System.Windows.Forms.NumericUpDown numPageSize;
        private System.Windows.Forms.Label lblActions;
        private System.Windows.Forms.Label lblOptions;
        private System.Windows.Forms.Label lblCCURELogin;
        private System.Windows.Forms.Label lblClientVersion;
        private System.Windows.Forms.Label lblPassword;
        private System.Windows.Forms.Label lblUserName;
        private System.Windows.Forms.Label lblServer;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnDefaults;
        private System.Windows.Forms.Button btnTestClient;
        private System.Windows.Forms.CheckBox cbDownloadPictures;
        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.Button btnCustomMappingOK;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label lblUDF;
        private System.Windows.Forms.CheckBox chkTrimCHUID;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.NumericUpDown nudKeepAliveMinutes;
    }
}
