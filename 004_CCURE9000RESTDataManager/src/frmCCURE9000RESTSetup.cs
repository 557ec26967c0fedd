/*
 * Shows a modal dialog for editing the option table of a CCURE 9000 REST data manager and returns
 * the edited values to the caller. ShowCCURE9000RestSetup stores the caller's table and database
 * handle, then opens the dialog. Its Load handler copies each option into a control, using a
 * default for any missing key, and fills the user-profile list and the custom-field mapping from
 * database queries. The OK buttons rebuild a new table from the controls, and an accepted dialog
 * merges that table into the caller's. The two test buttons copy the current, unsaved values into
 * a private data manager instance and show the result in the status label.
 */
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.Drawing;
using System.Threading;
using Ralvaria.Utilities;
using Ralvaria.Models;
using Ralvaria.Forms;
using CCURE9000RESTDataManager.Api;
using DataManagerBase;

namespace CCURE9000RESTDataManager
{
    public partial class frmCCURE9000RESTSetup : Form
    {
        /// <summary>
        /// Holds the caller's table while the form loads. BuildOptionsHashTable replaces it with a
        /// new table, so edits never touch the caller's table directly.
        /// </summary>
        private Hashtable m_htOptions;
        /// <summary>
        /// Must be set before the form loads, because the Load handler runs queries on it whether
        /// or not an option table was passed.
        /// </summary>
        private cDb m_dbConn;

        // Options
        public const string DEFAULT_CCURE9000REST_CLIENT_PATH = "localhost";
        public const string DEFAULT_CCURE9000REST_CONNECTOR_PATH = "localhost";
        /// <summary>
        /// These defaults apply only when a key is missing from the table. When no table is passed
        /// at all, the control values set in the designer stay, such as port 5000 and page size
        /// 1000.
        /// </summary>
        public const int DEFAULT_CCURE90000REST_CONNECTOR_PORT = 9000;
        public const string DEFAULT_CCURE9000REST_USER_NAME = "apiuser";
        public const string DEFAULT_CCURE9000REST_PASSWORD = "<default-password>";
        public const int DEFAULT_CCURE9000REST_PAGE_SIZE = 100;
        public const int DEFAULT_CCURE9000REST_JOURNAL_HOURS = 24;
        public const int DEFAULT_KEEP_ALIVE_MINS = 24 * 60;
        private const string DEFAULT_CCURE_VERSION = "3.00";
        private const int INVALID_ID = -1;

        /// <summary>
        /// Created with the form, so the UDF load can ask it for the user table's fields before any
        /// settings are given to it.
        /// </summary>
        private CCURE9000RESTDataManager testDM = new CCURE9000RESTDataManager();

        public frmCCURE9000RESTSetup()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Also called by btnDefaults_Click with an empty table. In that case every ContainsKey
        /// check fails and every control falls back to its default, including the profile selection
        /// and the custom mapping.
        /// </summary>
        private void frmCCURE9000RestSetup_Load(object sender, EventArgs e)
        {
            Hashtable CustomMapping = new Hashtable();
            string sError = "";

            // load existing options
            if (m_htOptions != null)
            {
                if (m_htOptions.ContainsKey("client_path"))
                {
                    txtServer.Text = (string)m_htOptions["client_path"];
                }
                else
                {
                    txtServer.Text = DEFAULT_CCURE9000REST_CLIENT_PATH;
                }

                if (m_htOptions.ContainsKey("connector_path"))
                {
                    txtConnectorServer.Text = (string)m_htOptions["connector_path"];
                }
                else
                {
                    txtConnectorServer.Text = DEFAULT_CCURE9000REST_CONNECTOR_PATH;
                }

                if (m_htOptions.ContainsKey("connector_port"))
                {
                    // The value is parsed from its string form, so both a boxed int and the
                    // decimal written by BuildOptionsHashTable load back, e.g. 5000m gives "5000"
                    // and then 5000. The number must be within the control's 0 to 65535 range, or
                    // assigning Value throws.
                    this.numConnectorPort.Value = int.Parse(m_htOptions["connector_port"].ToString());
                }
                else
                {
                    this.numConnectorPort.Value = DEFAULT_CCURE90000REST_CONNECTOR_PORT;
                }

                if (m_htOptions.ContainsKey("user_name"))
                {
                    txtUsername.Text = (string)m_htOptions["user_name"];
                }
                else
                {
                    txtUsername.Text = DEFAULT_CCURE9000REST_USER_NAME;
                }

                if (m_htOptions.ContainsKey("password"))
                {
                    txtPassword.Text = (string)m_htOptions["password"];
                }
                else
                {
                    txtPassword.Text = DEFAULT_CCURE9000REST_PASSWORD;
                }

                if (m_htOptions.ContainsKey("client_version"))
                {
                    cboClientVersion.Text = (string)m_htOptions["client_version"];
                }
                else
                {
                    cboClientVersion.Text = DEFAULT_CCURE_VERSION;
                }

                if (m_htOptions.ContainsKey("download_pictures"))
                {
                    // Boolean options are cast directly, so the stored value must be a boxed bool.
                    // A string such as "true" throws here.
                    cbDownloadPictures.Checked = (bool)m_htOptions["download_pictures"];
                }
                else
                {
                    cbDownloadPictures.Checked = true;
                }

                if (m_htOptions.ContainsKey("page_size"))
                {
                    // Must fall within 1 to 10000. Journal hours must fall within 0 to 336 and
                    // keep-alive minutes within 0 to 100000, or the assignment throws.
                    this.numPageSize.Value = int.Parse(m_htOptions["page_size"].ToString());
                }
                else
                {
                    this.numPageSize.Value = DEFAULT_CCURE9000REST_PAGE_SIZE;
                }

                if (m_htOptions.ContainsKey("keep_alive_mins"))
                {
                    this.nudKeepAliveMinutes.Value = int.Parse(m_htOptions["keep_alive_mins"].ToString());
                }
                else
                {
                    this.nudKeepAliveMinutes.Value = DEFAULT_KEEP_ALIVE_MINS;
                }

                if (m_htOptions.ContainsKey("journal_hours"))
                {
                    this.numJournalHours.Value = int.Parse(m_htOptions["journal_hours"].ToString());
                }
                else
                {
                    this.numJournalHours.Value = DEFAULT_CCURE9000REST_JOURNAL_HOURS;
                }

                //Load User Profile combobox
                this.cboUserProfiles.Items.Clear();

                string sql = "SELECT * FROM user_profiles WHERE deleted_at IS NULL ORDER BY name ASC";
                // If the query fails, dt is null and the list stays empty. The error text goes
                // into sError and is not shown.
                DataTable dt = this.m_dbConn.GetDataTableBySQL(sql, null, null, ref sError);
                if (dt != null)
                {
                    foreach (DataRow row in dt.Rows)
                    {
                        // Each entry shows the profile name and carries its id as text.
                        // BuildOptionsHashTable parses that id back to an int.
                        this.cboUserProfiles.Items.Add(new ItemWithID(modGeneral.NullToString(row["name"], ""), modGeneral.NullToString(row["id"], "")));
                    }
                }

                // An empty stored value means no profile, and the selection is cleared.
                // BuildOptionsHashTable writes -1 when nothing is selected, and that non-empty
                // value is parsed and passed on here.
                if (m_htOptions.ContainsKey("default_clearance_user_profile") && !string.IsNullOrEmpty(m_htOptions["default_clearance_user_profile"].ToString()))
                {
                    int id = int.Parse(m_htOptions["default_clearance_user_profile"].ToString());

                    ItemWithID.SetComboEntry(this.cboUserProfiles, id, false);
                }
                else
                {
                    this.cboUserProfiles.SelectedIndex = -1;
                }

                if (m_htOptions.ContainsKey("default_clearance_group"))
                {
                    this.txtClearanceGroup.Text = m_htOptions["default_clearance_group"].ToString();
                }
                else
                {
                    this.txtClearanceGroup.Text = "";
                }

                if (m_htOptions.ContainsKey("additional_udf_for_badge"))
                {
                    this.txtAdditionalUDFForBadge.Text = m_htOptions["additional_udf_for_badge"].ToString();
                }
                else
                {
                    this.txtAdditionalUDFForBadge.Text = "";
                }

                if (m_htOptions.ContainsKey("doors_filter"))
                {
                    this.txtDoorFilter.Text = m_htOptions["doors_filter"].ToString();
                }
                else
                {
                    this.txtDoorFilter.Text = "";
                }

                if (m_htOptions.ContainsKey("readers_filter"))
                {
                    this.txtReaderfilter.Text = m_htOptions["readers_filter"].ToString();
                }
                else
                {
                    this.txtReaderfilter.Text = "";
                }

                if (m_htOptions.ContainsKey("personneltype_company"))
                {
                    this.cbPersonnelTypeForCompany.Checked = (bool)m_htOptions["personneltype_company"];
                }
                else
                {
                    this.cbPersonnelTypeForCompany.Checked = false;
                }

                if (m_htOptions.ContainsKey("chuid_for_badge"))
                {
                    this.cbUseCHUID.Checked = (bool)m_htOptions["chuid_for_badge"];
                }
                else
                {
                    this.cbUseCHUID.Checked = false;
                }

                if (m_htOptions.ContainsKey("ignored_disabled"))
                {
                    this.cbIgnoreDisabled.Checked = (bool)m_htOptions["ignored_disabled"];
                }
                else
                {
                    this.cbIgnoreDisabled.Checked = false;
                }

                if (m_htOptions.ContainsKey("enable_pagination"))
                {
                    this.cbEnablePagination.Checked = (bool)m_htOptions["enable_pagination"];
                }
                else
                {
                    this.cbEnablePagination.Checked = true;
                }

                if (m_htOptions.ContainsKey("map_visitor"))
                {
                    this.cbMapVisitor.Checked = (bool)m_htOptions["map_visitor"];
                }
                else
                {
                    this.cbMapVisitor.Checked = false;
                }

                if (m_htOptions.ContainsKey("trim_chuid"))
                {
                    this.chkTrimCHUID.Checked = (bool)m_htOptions["trim_chuid"];
                }
                else
                {
                    this.chkTrimCHUID.Checked = false;
                }

                if (m_htOptions.ContainsKey("split_sync"))
                {
                    this.cbSplitSync.Checked = (bool)m_htOptions["split_sync"];
                }
                else
                {
                    this.cbSplitSync.Checked = false;
                }

                if (m_htOptions.ContainsKey("use_v2_notifications"))
                {
                    this.cbUseV2Notifications.Checked = (bool)m_htOptions["use_v2_notifications"];
                }
                else
                {
                    this.cbUseV2Notifications.Checked = true;
                }

                if (m_htOptions.ContainsKey("use_https"))
                {
                    this.cbUseHTTPS.Checked = (bool)m_htOptions["use_https"];
                }
                else
                {
                    this.cbUseHTTPS.Checked = true;
                }

                //CustomMapping   
                if (m_htOptions.ContainsKey("customFields"))
                {
                    // The stored value is used only if it is a Hashtable. Any other type leaves
                    // the mapping empty.
                    Hashtable customMappings = m_htOptions["customFields"] as Hashtable;

                    if (customMappings != null)
                    {
                        CustomMapping = customMappings;
                    }
                }
            }

            List<UDFData> udfData = new List<UDFData>();

            // Runs even when no option table was given, so the mapping control always receives the
            // current list of UDFs.
            string sql2 = "SELECT * FROM udfs WHERE deleted_at IS NULL";
            DataTable fieldsTable = this.m_dbConn.GetDataTableBySQL(sql2, null, null, ref sError);
            if (fieldsTable != null)
            {
                foreach (DataRow row in fieldsTable.Rows)
                {
                    udfData.Add(new UDFData(row));
                }
            }

            //Load CustomMapping UI                                 
            this.ctlCCURE9000RestUDFs.LoadDictionaryOfCustomFields(CustomMapping, this.testDM.GetTableDataFields(modDataManagerEnums.LISTS.USERS), null, udfData);

        }

        /// <summary>
        /// Takes the info entered on the form and puts in the options hashtable (doesn't check it)
        /// </summary>
        private void BuildOptionsHashTable()
        {
            // Stays -1 when no profile is selected, and that value is saved.
            int id = INVALID_ID;
            if (this.cboUserProfiles.SelectedIndex >= 0)
                id = int.Parse(((ItemWithID)(this.cboUserProfiles.Items[this.cboUserProfiles.SelectedIndex])).ID.ToString());
            // A new table is built rather than updating the old one. ShowCCURE9000RestSetup merges
            // it into the caller's table only after OK. Numeric values are stored as decimal,
            // straight from NumericUpDown.Value.
            this.m_htOptions = new Hashtable {
                ["client_path"] = this.txtServer.Text.TrimEnd(',', ' ', '/').Trim(),
                ["user_name"] = this.txtUsername.Text,
                ["password"] = this.txtPassword.Text,
                ["client_version"] = this.cboClientVersion.Text,
                ["connector_path"] = this.txtConnectorServer.Text,
                ["connector_port"] = this.numConnectorPort.Value,
                ["default_clearance_group"] = this.txtClearanceGroup.Text,
                ["default_clearance_user_profile"] = id,
                ["additional_udf_for_badge"] = this.txtAdditionalUDFForBadge.Text,
                ["doors_filter"] = this.txtDoorFilter.Text,
                ["readers_filter"] = this.txtReaderfilter.Text,
                ["download_pictures"] = this.cbDownloadPictures.Checked,
                ["personneltype_company"] = this.cbPersonnelTypeForCompany.Checked,
                ["chuid_for_badge"] = this.cbUseCHUID.Checked,
                ["ignored_disabled"] = this.cbIgnoreDisabled.Checked,
                ["enable_pagination"] = this.cbEnablePagination.Checked,
                ["map_visitor"] = this.cbMapVisitor.Checked,
                ["trim_chuid"] = this.chkTrimCHUID.Checked,
                ["split_sync"] = this.cbSplitSync.Checked,
                ["use_v2_notifications"] = this.cbUseV2Notifications.Checked,
                ["use_https"] = this.cbUseHTTPS.Checked,
                ["page_size"] = this.numPageSize.Value,
                ["keep_alive_mins"] = this.nudKeepAliveMinutes.Value,
                ["journal_hours"] = this.numJournalHours.Value,
                ["customFields"] = GetDictionaryOfCustomFields()
            };
        }

        /// <summary>
        /// The key set passed by ref starts as null and is ignored afterward. Only the returned
        /// table of custom mappings is kept.
        /// </summary>
        private Hashtable GetDictionaryOfCustomFields()
        {
            HashSet<string> fieldKeys = null;
            return this.ctlCCURE9000RestUDFs.GetDictionaryOfCustomFields(ref fieldKeys);
        }

        /// <summary>
        /// Rebuilds m_htOptions from the form before each test, so tests use the values currently
        /// on screen, even ones not yet confirmed with OK.
        /// </summary>
        private void CreateOrLoadTestConnect()
        {
            if (this.testDM == null)
            {
                this.testDM = new CCURE9000RESTDataManager();
            }

            BuildOptionsHashTable();
            this.testDM.SetSettings(this.m_htOptions, this.m_dbConn);
        }

        /// <summary>
        /// Show status on form
        /// </summary>
        private void ReportStatus(string sStatus)
        {
            // Shows the status in cyan bold, forces a repaint with Update so the highlight is drawn,
            // and waits 200 ms. It then restores the colour and weight. All of this runs on the
            // UI thread.
            this.lblStatus.Text = System.DateTime.Now.ToLongTimeString() + " : " + sStatus;
            Color c = this.lblStatus.BackColor;
            this.lblStatus.BackColor = Color.Cyan;
            Font fOriginal = this.lblStatus.Font;
            Font fBold = new Font(fOriginal.FontFamily, fOriginal.Size, FontStyle.Bold);
            this.lblStatus.Font = fBold;
            this.Update();
            Thread.Sleep(200);
            this.lblStatus.BackColor = c;
            this.lblStatus.Font = fOriginal;
            // The bold font is disposed only after the original font is back on the label, so the
            // label never keeps a disposed font.
            fBold.Dispose();
        }

        private void btnTestClient_Click(object sender, EventArgs e)
        {
            var sServer = (this.cbUseHTTPS.Checked ? "https://" : "http://") + this.txtServer.Text.TrimEnd(',', ' ', '/') + "/victorwebservice";

            // Runs before validation, so the test manager gets the form's settings even when the
            // check below fails.
            this.CreateOrLoadTestConnect();

            string sResult = "";

            if (CheckCredentials())
            {
                ReportStatus("Connecting...");

                // The base path is set globally, just before the status call, so the request goes
                // to the address now entered on the form.
                ApiGenerator.BasePath = sServer;
                if (this.testDM.GetStatus(ref sResult))
                {
                    ReportStatus("Successfully Connected!");
                }
                else
                {
                    ReportStatus("Connection Failure!\n" + sResult);
                }
            }
        }

        private void btnDefaults_Click(object sender, EventArgs e)
        {
            // A new empty table replaces the current one, and reloading from it resets every
            // control. The caller's table is untouched until OK merges values back.
            this.m_htOptions = new Hashtable();
            frmCCURE9000RestSetup_Load(sender, e);
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            BuildOptionsHashTable();
            // Setting DialogResult on a modal form closes it, and ShowDialog then returns OK to
            // ShowCCURE9000RestSetup.
            this.DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// validates the data entered on the form
        /// </summary>
        private bool CheckCredentials()
        {
            bool bSettingsOK = false;
            var sUriToCheck = (this.cbUseHTTPS.Checked ? "https://" : "http://") + this.txtServer.Text.TrimEnd(',', ' ', '/') + "/victorwebservice";
            // The server text must form an absolute http or https URI. When it doesn't, one
            // message is shown and the field checks below are skipped.
            if (!Uri.TryCreate(sUriToCheck, UriKind.Absolute, out Uri uriResult) || uriResult == null || (uriResult.Scheme != Uri.UriSchemeHttp && uriResult.Scheme != Uri.UriSchemeHttps))
            {
                ReportStatus("Please enter a valid server IP address.");
                return bSettingsOK;
            }
            // The checks run in order and only the first failure is reported: user name, then
            // password, then client version.
            if (txtUsername.Text == "")
                ReportStatus("Please enter username");
            else if (txtPassword.Text == "")
                ReportStatus("Please enter password");
            else if (cboClientVersion.Text == "")
                ReportStatus("Please enter client version");
            else
                bSettingsOK = true;

            return bSettingsOK;
        }

        private bool CheckConnectorSettings()
        {
            bool bSettingsOK = false;
            var sUriToCheck = (this.cbUseHTTPS.Checked ? "https://" : "http://") + this.txtConnectorServer.Text.TrimEnd(',', ' ', '/', ':') + ":" + this.numConnectorPort.Value.ToString();
            if (!Uri.TryCreate(sUriToCheck, UriKind.Absolute, out Uri uriResult) || uriResult == null || (uriResult.Scheme != Uri.UriSchemeHttp && uriResult.Scheme != Uri.UriSchemeHttps))
            {
                ReportStatus("Please enter a valid server IP address.");
                return bSettingsOK;
            }

            bSettingsOK = true;

            return bSettingsOK;
        }

        /// <summary>
        /// The caller's table and database are stored before ShowDialog because the Load handler,
        /// which runs during ShowDialog, reads both.
        /// </summary>
        public DialogResult ShowCCURE9000RestSetup(ref Hashtable htOptions, cDb db)
        {
            this.m_htOptions = htOptions;
            this.m_dbConn = db;

            DialogResult dr = this.ShowDialog();

            // The caller's table is only updated when the dialog is accepted. Values from the form
            // are merged into it, so keys not shown on the form are kept.
            if (dr == DialogResult.OK)
            {
                // If the caller passed null, the form's new table becomes the caller's table.
                if (htOptions == null)
                    htOptions = this.m_htOptions;
                else
                    foreach (DictionaryEntry de in this.m_htOptions)
                        htOptions[de.Key] = de.Value;
            }

            return dr;
        }

        private void cbShowPassword_CheckedChanged(object sender, EventArgs e)
        {
            // A PasswordChar of (char)0 shows the text in plain form. '*' masks it again.
            txtPassword.PasswordChar = cbShowPassword.Checked ? (char)0 : '*';
        }

        private void btnTestConnector_Click(object sender, EventArgs e)
        {
            string sResult = "";

            this.CreateOrLoadTestConnect();

            // The settings are already copied into testDM before this check, so a failed check
            // still leaves them there.
            if (!CheckConnectorSettings())
            {
                return;
            }
            ReportStatus("Connecting...");

            // The connection uses the host and port copied into testDM by CreateOrLoadTestConnect,
            // not the URI built in CheckConnectorSettings.
            if (this.testDM.GetConnectorStatus(ref sResult, true))
            {
                ReportStatus("Successfully connected to CCURE Connector Service!");
            }
            else
            {
                ReportStatus("Connection Failure!\n" + sResult);
            }
        }

        private void btnCustomMappingOK_Click(object sender, EventArgs e)
        {
            // Does the same as btnOK_Click, so accepting from the Custom Mapping tab also saves
            // every setting on the Setup tab.
            BuildOptionsHashTable();
            this.DialogResult = DialogResult.OK;
        }
    }
}
