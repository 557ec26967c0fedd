/*
 * Shows a modal dialog for editing API connection settings (server URL, user name, password, page
 * size) and an event server host and port, all held in a string-keyed Hashtable. ShowCYVELINSetup
 * stores the caller's table and opens the dialog, and the Load handler then fills each control
 * from its key, or from the matching DEFAULT_ constant when the key is missing. Connect and OK
 * rebuild the table from the controls, and Defaults swaps in an empty one. Connect also passes the
 * table and the database handle to a CYVELINDataManager and reports the status it returns. The
 * table reaches the caller only when the dialog ends with OK.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;


using Ralvaria.Utilities;

namespace CyvaRo
{
   public class CYVELINSettingsForm : System.Windows.Forms.Form
   {
      
      /// <summary>
      /// Current settings table, keyed "base_path", "user_name", "password", "page_size",
      /// "server_ip" and "server_port"; the Load handler reads it and BuildOptionsHashTable
      /// replaces it.
      /// </summary>
      Hashtable m_htOptions;
      cDb m_dbConn;
      /// <summary>
      /// Created with the form and reused by every Connect click, so each test runs against the
      /// same manager with freshly set settings.
      /// </summary>
      CYVELINDataManager testDM = new CYVELINDataManager();

      private System.Windows.Forms.Label apiServerLabel;
      private System.Windows.Forms.TextBox txtServer;
      private System.Windows.Forms.Label usernameLabel;
      private System.Windows.Forms.TextBox txtUsername;
      private System.Windows.Forms.TextBox txtPassword;
      private System.Windows.Forms.Label passwordLabel;

      private System.Windows.Forms.Button btnConnect;
      private System.Windows.Forms.Button btnOk;
      private System.Windows.Forms.Button btnDefaults;
      private System.Windows.Forms.Label statusLabel;
      private System.Windows.Forms.NumericUpDown pageSize;
      private System.Windows.Forms.Label pageSizeLabel;
      private System.Windows.Forms.Label settingsTitleLabel;
      private System.Windows.Forms.Label eventsTitleLabel;
      private System.Windows.Forms.TextBox txt_eventIp;
      private System.Windows.Forms.Label serverIpLabel;
      private System.Windows.Forms.Label portLabel;
      private System.Windows.Forms.NumericUpDown nuPort;
      private System.ComponentModel.IContainer components;

      /// <summary>
      /// Used by the Load handler for any key absent from the table, including after Defaults
      /// empties it.
      /// </summary>
      public const string DEFAULT_CYVELIN_BASE_PATH = @"https://access-server.example/api/dwr/jsonp/";
      public const string DEFAULT_CYVELIN_USER_NAME = @"SERVICEUSER";
      public const string DEFAULT_CYVELIN_PASSWORD = @"PASSWORD";
      public const int    DEFAULT_CYVELIN_PAGE_SIZE = 100;

      public const string DEFAULT_CYVELIN_EVENT_IP = "localhost";
      public const int DEFAULT_CYVELIN_EVENT_PORT = 5000;

      public CYVELINSettingsForm()
      {
         InitializeComponent();
      }

      /// <summary>
      /// When no table was passed (null), nothing is set and the controls keep their designer
      /// values, e.g. port 9000 rather than DEFAULT_CYVELIN_EVENT_PORT.
      /// </summary>
      private void CyvelinSettingsForm_Load(object sender, System.EventArgs e)
      {

         // load settings
         //
         if (m_htOptions != null)
         {
            // base path
            if (m_htOptions.ContainsKey("base_path"))
            {
               txtServer.Text = (string)m_htOptions["base_path"];
            }
            else
            {
               txtServer.Text = DEFAULT_CYVELIN_BASE_PATH;
            }

            // username
            if (m_htOptions.ContainsKey("user_name"))
            {
               txtUsername.Text = (string)m_htOptions["user_name"];
            }
            else
            {
               txtUsername.Text = DEFAULT_CYVELIN_USER_NAME;
            }

            // password
            if (m_htOptions.ContainsKey("password"))
            {
               txtPassword.Text = (string)m_htOptions["password"];
            }
            else
            {
               txtPassword.Text = DEFAULT_CYVELIN_PASSWORD;
            }

            // page_size
            if (m_htOptions.ContainsKey("page_size") && !string.IsNullOrEmpty(m_htOptions["page_size"].ToString()))
            {
               // A value rebuilt by this form is a boxed decimal, e.g. 100m, which ToString turns
               // into "100" and Int32.Parse turns into 100; NumericUpDown throws if the result is
               // outside 1..1000.
               pageSize.Value = Int32.Parse(m_htOptions["page_size"].ToString());
            }
            else
            {
               pageSize.Value = DEFAULT_CYVELIN_PAGE_SIZE;
            }

            if (m_htOptions.ContainsKey("server_ip"))
            {
               txt_eventIp.Text = m_htOptions["server_ip"].ToString();
            }
            else
            {
               txt_eventIp.Text = DEFAULT_CYVELIN_EVENT_IP;

            }

            if (m_htOptions.ContainsKey("server_port") && !string.IsNullOrEmpty(m_htOptions["server_port"].ToString()))
            {
               // Same round trip as page_size; the control accepts only 1..65535.
               nuPort.Value = Int32.Parse(m_htOptions["server_port"].ToString());
            }
            else
            {
               nuPort.Value = DEFAULT_CYVELIN_EVENT_PORT;
            }
         }
      }

      private void BuildOptionsHashTable()
      {
         // Always creates a new table rather than editing the old one, so the caller's original
         // table stays untouched unless OK hands this one back; page_size and server_port are
         // stored as decimal.
         m_htOptions = new Hashtable()
         {
            { "base_path", txtServer.Text },
            { "user_name", txtUsername.Text },
            { "password", txtPassword.Text },
            { "page_size", pageSize.Value },
            { "server_ip", txt_eventIp.Text},
            { "server_port", nuPort.Value}
         };
      }

      private void CreateOrLoadTestConnect()
      {
         if (testDM == null)
            testDM = new CYVELINDataManager();
         // Rebuilt before every test so the manager sees what is on screen now, not what was
         // loaded.
         BuildOptionsHashTable();
         testDM.SetSettings(m_htOptions, m_dbConn);
      }

      private void ReportStatus(string sStatus)
      {
         statusLabel.Text = System.DateTime.Now.ToLongTimeString() + " : " + sStatus;

         Color originalBackColor = statusLabel.BackColor;
         Font originalFont = statusLabel.Font;
         Font boldFont = new Font(originalFont.FontFamily,
            originalFont.Size,
            FontStyle.Bold);
         statusLabel.BackColor = Color.Cyan;
         statusLabel.Font = boldFont;
         // Forces the cyan, bold state to paint before Sleep blocks the UI thread; without it the
         // highlight would never appear.
         Update();
         Thread.Sleep(200);

         statusLabel.BackColor = originalBackColor;
         statusLabel.Font = originalFont;
         // Disposed only after the label has been switched back to its original font.
         boldFont.Dispose();
      }

      private void btnConnect_Click(object sender, System.EventArgs e)
      {
         CreateOrLoadTestConnect();
         string sStatus = "";
         // GetStatus runs only when all three credential fields are filled; otherwise the status
         // label already holds the prompt for the first empty one.
         if (CheckAndUpdateCredentials())
            if ((testDM.GetStatus(ref sStatus)))
            {
               ReportStatus("Successfully Logged In!");
            }
            else
            {
               ReportStatus("Connection Failure!\n" + sStatus);
            }
      }
      private void btnOk_Click(object sender, System.EventArgs e)
      {
         BuildOptionsHashTable();
         // The OK result is set whatever these checks return; their messages only land in the
         // status label.
         CheckAndUpdateCredentials();
         CheckServerSettings();
         DialogResult = DialogResult.OK;
      }

      private void btnDefaults_Click(object sender, System.EventArgs e)
      {
         m_htOptions = new Hashtable();
         // Re-running the load logic on an empty table sends every field down its default branch.
         CyvelinSettingsForm_Load(sender, e);
      }

      private bool CheckServerSettings()
      {
         bool bRet = false;
         // CheckHostName returns Unknown for an empty or malformed name; "localhost" counts as a
         // DNS name and passes.
         if (Uri.CheckHostName(txt_eventIp.Text) == UriHostNameType.Unknown)
         {
            statusLabel.Text = "Please enter an valid IP for the event server.";
         }
         else if (!Int32.TryParse(nuPort.Value.ToString(), out int port))
         {
            statusLabel.Text = "Please enter a valid port for the event server";
         }
         else
         {
            bRet = true;
         }
         return bRet;
      }
          
      private bool CheckAndUpdateCredentials()
      {
         bool bRet = false;
         // check username
         //
         if (string.IsNullOrEmpty(txtServer.Text))
         {
            statusLabel.Text = "Please enter the server URL.";
         }
         else if (String.IsNullOrEmpty(txtUsername.Text))
         {
            statusLabel.Text = "Please enter a username.";
         }
         else if(string.IsNullOrEmpty(txtPassword.Text))
         {
            statusLabel.Text = "Please enter a password.";
         }
         else
         {
            bRet = true;
         }
         return bRet;
      }

      /// <summary>
      /// The caller's table is shown as-is. Connect, Defaults and OK each replace it with a new
      /// table, which is handed back through htOptions only when the dialog closes with OK.
      /// </summary>
      public DialogResult ShowCYVELINSetup(
         ref Hashtable htOptions,
         cDb db)
      {
         DialogResult ret = new DialogResult();

         m_htOptions = htOptions;
         m_dbConn = db;

         // Blocks until a button sets DialogResult or the window closes. The Load event fires
         // here, so m_htOptions must be assigned beforehand.
         ret = ShowDialog();

         if (ret == DialogResult.OK)
            htOptions = m_htOptions;
         return ret;
      }

      // UI CONTROLS
      //
      /// <summary>
      /// Clean up any resources being used.
      /// </summary>
      protected override void Dispose(bool disposing)
      {
         if (disposing && (components != null))
         {
            components.Dispose();
         }
         base.Dispose(disposing);
      }

      #region Windows Form Designer generated code
      /// <summary>
      /// Required method for Designer support - do not modify
      /// the contents of this method with the code editor.
      /// </summary>
      private void InitializeComponent()
      {
         System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CYVELINSettingsForm));
         apiServerLabel = new System.Windows.Forms.Label();
         txtServer = new System.Windows.Forms.TextBox();
         usernameLabel = new System.Windows.Forms.Label();
         txtUsername = new System.Windows.Forms.TextBox();
         txtPassword = new System.Windows.Forms.TextBox();
         passwordLabel = new System.Windows.Forms.Label();
         btnConnect = new System.Windows.Forms.Button();
         btnOk = new System.Windows.Forms.Button();
         btnDefaults = new System.Windows.Forms.Button();
         statusLabel = new System.Windows.Forms.Label();
         pageSize = new System.Windows.Forms.NumericUpDown();
         pageSizeLabel = new System.Windows.Forms.Label();
         settingsTitleLabel = new System.Windows.Forms.Label();
         eventsTitleLabel = new System.Windows.Forms.Label();
         txt_eventIp = new System.Windows.Forms.TextBox();
         serverIpLabel = new System.Windows.Forms.Label();
         portLabel = new System.Windows.Forms.Label();
         this.nuPort = new System.Windows.Forms.NumericUpDown();
         ((System.ComponentModel.ISupportInitialize)(this.pageSize)).BeginInit();
         ((System.ComponentModel.ISupportInitialize)(this.nuPort)).BeginInit();
         this.SuspendLayout();
         // 
         // apiServerLabel
         // 
         apiServerLabel.AutoSize = true;
         apiServerLabel.Location = new System.Drawing.Point(15, 17);
         apiServerLabel.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
         apiServerLabel.Name = "apiServerLabel";
         apiServerLabel.Size = new System.Drawing.Size(54, 13);
         apiServerLabel.TabIndex = 0;
         apiServerLabel.Text = "Server IP:";
         // 
         // txtServer
         // 
         txtServer.Location = new System.Drawing.Point(77, 17);
         txtServer.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
         txtServer.Name = "txtServer";
         txtServer.Size = new System.Drawing.Size(213, 20);
         txtServer.TabIndex = 1;
         // 
         // usernameLabel
         // 
         usernameLabel.AutoSize = true;
         usernameLabel.Location = new System.Drawing.Point(15, 52);
         usernameLabel.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
         usernameLabel.Name = "usernameLabel";
         usernameLabel.Size = new System.Drawing.Size(58, 13);
         usernameLabel.TabIndex = 2;
         usernameLabel.Text = "Username:";
         // 
         // txtUsername
         // 
         txtUsername.Location = new System.Drawing.Point(77, 52);
         txtUsername.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
         txtUsername.Name = "txtUsername";
         txtUsername.Size = new System.Drawing.Size(213, 20);
         txtUsername.TabIndex = 3;
         // 
         // txtPassword
         // 
         txtPassword.Location = new System.Drawing.Point(77, 84);
         txtPassword.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
         txtPassword.Name = "txtPassword";
         txtPassword.Size = new System.Drawing.Size(213, 20);
         txtPassword.TabIndex = 4;
         // 
         // passwordLabel
         // 
         passwordLabel.AutoSize = true;
         passwordLabel.Location = new System.Drawing.Point(15, 86);
         passwordLabel.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
         passwordLabel.Name = "passwordLabel";
         passwordLabel.Size = new System.Drawing.Size(56, 13);
         passwordLabel.TabIndex = 5;
         passwordLabel.Text = "Password:";
         // 
         // btnConnect
         // 
         btnConnect.Location = new System.Drawing.Point(16, 128);
         btnConnect.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
         btnConnect.Name = "btnConnect";
         btnConnect.Size = new System.Drawing.Size(83, 50);
         btnConnect.TabIndex = 6;
         btnConnect.Text = "Connect";
         btnConnect.UseVisualStyleBackColor = true;
         btnConnect.Click += new System.EventHandler(this.btnConnect_Click);
         // 
         // btnOk
         // 
         btnOk.Location = new System.Drawing.Point(108, 128);
         btnOk.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
         btnOk.Name = "btnOk";
         btnOk.Size = new System.Drawing.Size(83, 50);
         btnOk.TabIndex = 7;
         btnOk.Text = "OK";
         btnOk.UseVisualStyleBackColor = true;
         btnOk.Click += new System.EventHandler(this.btnOk_Click);
         // 
         // btnDefaults
         // 
         btnDefaults.Location = new System.Drawing.Point(200, 128);
         btnDefaults.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
         btnDefaults.Name = "btnDefaults";
         btnDefaults.Size = new System.Drawing.Size(90, 50);
         btnDefaults.TabIndex = 8;
         btnDefaults.Text = "Defaults";
         btnDefaults.UseVisualStyleBackColor = true;
         btnDefaults.Click += new System.EventHandler(this.btnDefaults_Click);
         // 
         // statusLabel
         // 
         statusLabel.AutoSize = true;
         statusLabel.Location = new System.Drawing.Point(15, 200);
         statusLabel.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
         statusLabel.Name = "statusLabel";
         statusLabel.Size = new System.Drawing.Size(37, 13);
         statusLabel.TabIndex = 9;
         statusLabel.Text = "Status";
         // 
         // pageSize
         // 
         pageSize.Increment = new decimal(new int[] {
            100,
            0,
            0,
            0});
         pageSize.Location = new System.Drawing.Point(325, 61);
         pageSize.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
         pageSize.Maximum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
         pageSize.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
         pageSize.Name = "pageSize";
         pageSize.Size = new System.Drawing.Size(90, 20);
         pageSize.TabIndex = 10;
         pageSize.Value = new decimal(new int[] {
            100,
            0,
            0,
            0});
         // 
         // pageSizeLabel
         // 
         pageSizeLabel.AutoSize = true;
         pageSizeLabel.Location = new System.Drawing.Point(325, 38);
         pageSizeLabel.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
         pageSizeLabel.Name = "pageSizeLabel";
         pageSizeLabel.Size = new System.Drawing.Size(88, 13);
         pageSizeLabel.TabIndex = 11;
         pageSizeLabel.Text = "Pagination Count";
         // 
         // settingsTitleLabel
         // 
         settingsTitleLabel.AutoSize = true;
         settingsTitleLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
         settingsTitleLabel.Location = new System.Drawing.Point(325, 15);
         settingsTitleLabel.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
         settingsTitleLabel.Name = "settingsTitleLabel";
         settingsTitleLabel.Size = new System.Drawing.Size(67, 17);
         settingsTitleLabel.TabIndex = 13;
         settingsTitleLabel.Text = "Settings";
         // 
         // eventsTitleLabel
         // 
         eventsTitleLabel.AutoSize = true;
         eventsTitleLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
         eventsTitleLabel.Location = new System.Drawing.Point(325, 96);
         eventsTitleLabel.Name = "eventsTitleLabel";
         eventsTitleLabel.Size = new System.Drawing.Size(113, 17);
         eventsTitleLabel.TabIndex = 14;
         eventsTitleLabel.Text = "Event Settings";
         // 
         // txt_eventIp
         // 
         txt_eventIp.Location = new System.Drawing.Point(395, 125);
         txt_eventIp.Name = "txt_eventIp";
         txt_eventIp.Size = new System.Drawing.Size(132, 20);
         txt_eventIp.TabIndex = 15;
         // 
         // serverIpLabel
         // 
         serverIpLabel.AutoSize = true;
         serverIpLabel.Location = new System.Drawing.Point(323, 128);
         serverIpLabel.Name = "serverIpLabel";
         serverIpLabel.Size = new System.Drawing.Size(54, 13);
         serverIpLabel.TabIndex = 16;
         serverIpLabel.Text = "Server IP:";
         // 
         // portLabel
         // 
         portLabel.AutoSize = true;
         portLabel.Location = new System.Drawing.Point(323, 158);
         portLabel.Name = "portLabel";
         portLabel.Size = new System.Drawing.Size(29, 13);
         portLabel.TabIndex = 17;
         portLabel.Text = "Port:";
         // 
         // nuPort
         // 
         this.nuPort.Increment = new decimal(new int[] {
            100,
            0,
            0,
            0});
         this.nuPort.Location = new System.Drawing.Point(395, 154);
         this.nuPort.Margin = new System.Windows.Forms.Padding(2);
         this.nuPort.Maximum = new decimal(new int[] {
            65535,
            0,
            0,
            0});
         this.nuPort.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
         this.nuPort.Name = "nuPort";
         this.nuPort.Size = new System.Drawing.Size(132, 20);
         this.nuPort.TabIndex = 19;
         this.nuPort.Value = new decimal(new int[] {
            9000,
            0,
            0,
            0});
         // 
         // CYVELINSettingsForm
         // 
         this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
         this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
         this.ClientSize = new System.Drawing.Size(539, 361);
         this.Controls.Add(this.nuPort);
         this.Controls.Add(portLabel);
         this.Controls.Add(serverIpLabel);
         this.Controls.Add(txt_eventIp);
         this.Controls.Add(eventsTitleLabel);
         this.Controls.Add(settingsTitleLabel);
         this.Controls.Add(pageSizeLabel);
         this.Controls.Add(pageSize);
         this.Controls.Add(statusLabel);
         this.Controls.Add(btnDefaults);
         this.Controls.Add(btnOk);
         this.Controls.Add(btnConnect);
         this.Controls.Add(passwordLabel);
         this.Controls.Add(txtPassword);
         this.Controls.Add(txtUsername);
         this.Controls.Add(usernameLabel);
         this.Controls.Add(txtServer);
         this.Controls.Add(apiServerLabel);
         this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
         this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
         this.Margin = new System.Windows.Forms.Padding(2);
         this.MaximizeBox = false;
         this.MinimizeBox = false;
         this.Name = "CYVELINSettingsForm";
         this.Text = "CYVELIN Data Manager";
         this.Load += new System.EventHandler(this.CyvelinSettingsForm_Load);
         ((System.ComponentModel.ISupportInitialize)(this.pageSize)).EndInit();
         ((System.ComponentModel.ISupportInitialize)(this.nuPort)).EndInit();
         this.ResumeLayout(false);
         this.PerformLayout();

      }
      #endregion
   }
}
