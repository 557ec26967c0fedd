/*
 * Connects the host application to a CCURE 9000 server over REST and to a separate connector
 * service. SetSettings reads the settings hashtable into fields and into the shared ApiGenerator
 * (base path, page size, instance). Login and session checks go through ApiGenerator. AddActivity
 * checks the connector with a GET, builds a JSON body in PrepareActivity from local database
 * lookups, POSTs it and maps the reply to an ACTIVITY_RESULT. A SignalR hub connection is started,
 * torn down and rebuilt through event handlers that unsubscribe themselves before each
 * reconnection.
 */
using CCURE9000RESTDataManager.Api;
using CCURE9000RESTDataManager.Model;
using DataManagerBase;
using Microsoft.AspNet.SignalR.Client;
using Newtonsoft.Json.Linq;
using RestSharp;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Ralvaria.Models;
using Ralvaria.Utilities;
using static Ralvaria.Utilities.Logging;
using static Ralvaria.Models.modXPEModelDataTypes;
using Task = System.Threading.Tasks.Task;

namespace CCURE9000RESTDataManager
{
    public partial class CCURE9000RESTDataManager : cBaseDataManager
    {
        /// <summary>
        /// Client for the connector service. It is created lazily by GetConnectorStatus and reused
        /// by AddActivity, which relies on GetConnectorStatus having run first in the same call.
        /// </summary>
        public RestClient connectorApi;

        private const string INVALID_BADGE = "INVALID";
        /// <summary>
        /// Sentinel for a missing id. It is the default for the clearance profile, the fallback for
        /// NullToInteger door and reader lookups, and the user id sent when a user has no numeric
        /// external id.
        /// </summary>
        private const int INVALID_ID = -1;
        private const string ISO_8601_FORMAT = "yyyy-MM-ddTHH:mm:ss";
        /// <summary>
        /// Used as the ApiGenerator page size when pagination is off, so any result set fits in a
        /// single page.
        /// </summary>
        private const int MAX_PAGES = int.MaxValue;

        private const int PERSONNEL_UDF_ID = 1000;
        private const int CREDENTIAL_UDF_ID = 1001;
        private const string CCURE_MAX_DURATION = "864000000000";

        // CCURE Connector Service headers
        private const string CONNECTOR_HEADER_KEY = "xpe_ccure";
        private const string CONNECTOR_HEADER_VALUE = "<CONNECTOR_HEADER_VALUE>";

        private const string activityPushRoute = "/api/activity";
        private const string CCUREGUID = "<CCURE_CLIENT_GUID>";
        private const string CCURE_CLIENT_NAME = "XPressEntry";
        private string connectorPath;

        private string m_sUserName;
        private string m_sPassword;
        private string m_sClientVersion;
        private string m_sAdditionalUDF;
        private string m_sDoorFilter;
        private string m_sReaderFilter;
        private bool m_bDownloadPictures = false;
        private bool m_bPersonnelTypeForCompany = false;
        private bool m_bUseCHUID = false;
        private bool m_bIgnoreDisabled = false;
        private bool m_bEnablePagination = false;
        private bool m_bMapVisitor = false;
        private bool m_bSplitSync = false;
        /// <summary>
        /// Unlike the other flags this one defaults to true. When set, StartSignalRConnection adds
        /// the session cookie to the hub.
        /// </summary>
        private bool m_bUseV2Notifications = true;
        private int m_iHoursForJournal = 0;
        private int pageSize;
        private bool m_bUseHTTPS = true;
        private bool m_bTrimCHUID = false;
        private int m_iKeepAliveMins = 0;
        private string m_sSessionForEvents;
        private int m_iDefaultClearanceProfileID = INVALID_ID;
        private string m_sClearanceGroup;
        private Hashtable m_htCustomFields;
        private Hashtable m_htChuids;

        /// <summary>
        /// Keyed by table name plus "_last_modified", for example "users_last_modified". The
        /// constructor seeds every key, so indexer writes and reads for these tables always find an
        /// entry.
        /// </summary>
        private Dictionary<string, DateTime> m_dlastModifiedTimes;

        /// <summary>
        /// Fully qualified CCURE object type names.
        /// </summary>
        private List<string> eventTypes = new List<string>() { { "SoftwareHouse.NextGen.Common.SecurityObjects.Personnel" },
        { "SoftwareHouse.NextGen.Common.SecurityObjects.Credential" },
        { "SoftwareHouse.NextGen.Common.SecurityObjects.Clearance" },
        { "SoftwareHouse.NextGen.Common.SecurityObjects.PersonnelClearancePair" },
        { "SoftwareHouse.CrossFire.Common.Objects.TimeSpec" },
        { "SoftwareHouse.CrossFire.Common.Objects.TimeInterval" },
        { "SoftwareHouse.NextGen.Common.SecurityObjects.PersonnelType" },
        { "SoftwareHouse.NextGen.Common.SecurityObjects.Images" },
            };

        /// <summary>
        /// Twelve table names whose last-modified keys are seeded in the constructor and optionally
        /// overwritten from settings in SetSettings.
        /// </summary>
        private List<string> tableNames = new List<string>() { { "users" },{ "pictures"}, { "badges" },{ "groups" }, 
            { "groups_readers" }, { "groups_zones" },{ "doors" }, { "readers" }, { "timezones" },
            { "timezone_intervals" },{ "zones" }, {"companies" } };

        // SignalR variables
        private new HubConnection hub;
        private new IHubProxy myhubproxy;
        private new IDisposable notifySub;
        private readonly object m_oSessionLock;
        /// <summary>
        /// Starts at the 1970 epoch, the same baseline the constructor uses for table timestamps.
        /// </summary>
        private DateTime LastJournalNotificationTime = new DateTime(1970, 1, 1);
        private System.Threading.Timer m_KeepAliveSignalRTimer = null;
        private CCURERestEvent LastJournalEvent;

        /// <summary>
        /// Property name lists per object kind. The user list is rebuilt in SetSettings so that
        /// custom field names can be appended to the four defaults.
        /// </summary>
        private List<string> m_lUserDisplayProperties = new List<string>() { {"MiddleName"},{ "CanHost"},{ "PersonnelTypeID"},{ "LastModifiedTime" } };
        private List<string> m_lBadgeDisplayProperties = new List<string>() { {"CardNumber"},{ "ActivationDateTime"},{ "ExpirationDateTime"},{ "FacilityCode"},{ "LastModifiedTime"},{ "Lost"},
            { "Stolen"},{ "Disabled"},{"CHUID"}, {"CHUIDFormatID"} };
        private List<string> m_lCompanyDisplayProperties = new List<string>() { { "Name" }, { "LastModifiedTime" }, { "CanBeVisitor" } };
        private List<string> m_lGroupDisplayProperties = new List<string>() { {"Name"},{ "LastModifiedTime" } };
        private List<string> m_lDoorDisplayProperties = new List<string>() { {"EntryAreaName"},{ "ExitAreaName" },{ "InReaderID"},{ "OutReaderID"},{ "LastModifiedTime"},{ "Name" } };
        private List<string> m_lReaderDisplayProperties = new List<string>() { {"Name"},{ "ParentID"},{ "TimeZoneID"},{ "LastModifiedTime" } };
        private List<string> m_lTimezoneDisplayProperties = new List<string>() { { "Name" }, { "LastModifiedTime" } };
        private List<string> m_lZoneDisplayProperties = new List<string>() { { "Name" }, { "Description" }, { "LastModifiedTime" } };
        private List<string> m_lGroupUserDisplayProperties = new List<string>() { { "ObjectID" } };
        private List<string> m_lGroupItemsDisplayProperties = new List<string>() { { "ClearanceID" }, { "DoorID" }, { "DoorGroupID" }, { "ScheduleID" }, { "LastModifiedTime" } };
        private List<string> m_lImageDisplayProperties = new List<string>() { { "Thumbnail" }, { "LastModifiedTime" }, { "ParentClassType" }, { "Primary" }, { "ParentID" } };
        private List<string> m_lUDFDisplayProperties = new List<string>() { {"Name" }, };

        /// <summary>
        /// Fills the last-modified dictionary before any settings are applied, so a table with no
        /// saved timestamp falls back to 1970-01-01.
        /// </summary>
        public CCURE9000RESTDataManager() : base()
        {
            // Initialize table last modified times to epoch
            DateTime epoch = new DateTime(1970, 1, 1);

            m_dlastModifiedTimes = new Dictionary<string, DateTime>();
            foreach (string table in tableNames)
            {
                // The suffix must match the one SetSettings uses when reading saved timestamps, or
                // saved values would never replace the epoch.
                string tableLastModified = table + "_last_modified";
                m_dlastModifiedTimes.Add(tableLastModified, epoch);
            }
        }

        /// <summary>
        /// Builds a Login from the stored credentials, the fixed client name and the client GUID,
        /// then delegates to ApiGenerator. The temp flag is passed through unchanged.
        /// </summary>
        public bool CCURELogin(ref string sErr, bool temp)
        {
            // All three values come from SetSettings. If any is null or empty, no request is made
            // and false is returned with a message.
            if (!string.IsNullOrEmpty(this.m_sUserName) && !string.IsNullOrEmpty(this.m_sPassword) && !string.IsNullOrEmpty(this.m_sClientVersion))
            {
                Login loginObj = new Login(this.m_sUserName, this.m_sPassword, CCURE_CLIENT_NAME, CCUREGUID, this.m_sClientVersion);
                return AuthenticateLogin(loginObj, ref sErr, temp);
            }
            else
            {
                sErr = "Missing required fields to login.";
                return false;
            }
        }

        public bool AuthenticateLogin(Login loginObj, ref string sErr, bool temp)
        {
            return ApiGenerator.AuthenticateLogin(loginObj, ref sErr, temp);
        }

        public override DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE GetDataManagerType()
        {
            return modDataManagerEnums.DATAMANAGER_TYPE.CCURE9000REST;
        }

        /// <summary>
        /// Reuses an active session when ApiGenerator reports one and only logs in otherwise, so
        /// repeated calls do not open new sessions. The login is always made with temp set to
        /// false.
        /// </summary>
        public bool BeginSession(ref string sErr)
        {
            bool loggedIn = false;
            // First check if there's an existing session
            loggedIn = ApiGenerator.CheckActiveSession(ref sErr);
            if (!loggedIn)
            {
                loggedIn = this.CCURELogin(ref sErr, false);

            }
            return loggedIn;
        }

        public override bool GetStatus(ref string sErr)
        {
            return ApiGenerator.CheckVictorAlive(ref sErr);
        }

        /// <summary>
        /// A GET on the activity route serves as a liveness probe for the connector. Passing
        /// createNew, or having no client yet, builds a fresh RestClient from connectorPath.
        /// </summary>
        public bool GetConnectorStatus(ref string sErr, bool createNew)
        {
            if (connectorApi == null || createNew)
            {
                connectorApi = new RestClient(connectorPath);
            }
            else
            {
                // The old header is removed before it is added again, so a reused client does not
                // carry the connector header twice.
                connectorApi.RemoveDefaultParameter(CONNECTOR_HEADER_KEY);
            }

            connectorApi.AddDefaultHeader(CONNECTOR_HEADER_KEY, CONNECTOR_HEADER_VALUE);
            RestRequest req = new RestRequest(activityPushRoute, Method.GET);
            IRestResponse response = connectorApi.Execute(req);
            if (response.IsSuccessful) { return true; }
            else
            {
                HandleConnectorServiceError(response, ref sErr);
            }

            return false;
        }
        /// <summary>
        /// Fills sErr for a failed connector call. A transport error with status 0 means no HTTP
        /// response arrived, and a 500 gets its own message. Other status codes under
        /// ResponseStatus.Error leave sErr as it was, and any other ResponseStatus gets the generic
        /// message.
        /// </summary>
        public void HandleConnectorServiceError(IRestResponse response, ref string sErr)
        {
            if (response.ResponseStatus == ResponseStatus.Error)
            {
                switch (response.StatusCode)
                {
                    case 0:
                        sErr = "CCUREConnectorService not responding, please check the address and port number as well as the status of the CCUREConnectorService.";
                        break;
                    case HttpStatusCode.InternalServerError:
                        sErr = "CCUREConnectorService Internal server error.";
                        break;
                    default:
                        break;
                }
            }
            else
            {
                sErr = "Unknown error when attempting to connect to CCUREConnectorService. Please check the address and port number as well as the status of the CCUREConnectorService.";
            }
        }
        /// <summary>
        /// Posts to the logout endpoint with the given key in the session-id header and returns
        /// whether the HTTP call succeeded.
        /// </summary>
        public bool CCURELogout(ref string sErr, string sessionKey)
        {
            // Check if API has been initialized with base path
            if (string.IsNullOrEmpty(ApiGenerator.BasePath) || string.IsNullOrEmpty(sessionKey))
            {
                // With no base path or no key, no request is made. The method sets a message but
                // still returns true.
                sErr = "CCURE REST API client not initialized. Please login.";
                return true;
            }

            const string path = "/api/Authenticate/Logout";

            // A standalone client is used, so only the key passed in is sent, whatever session
            // ApiGenerator currently holds.
            RestClient logoutApi = new RestClient(ApiGenerator.BasePath);
            logoutApi.AddDefaultHeader("session-id", sessionKey);

            RestRequest req = new RestRequest(path, Method.POST);
            IRestResponse response = logoutApi.Execute(req);

            return response.IsSuccessful;
        }

        public override DialogResult ShowSettingsForm()
        {
            frmCCURE9000RESTSetup f = new frmCCURE9000RESTSetup();
            return f.ShowCCURE9000RestSetup(ref m_htSettings, g_dbConn);
        }

        /// <summary>
        /// Order of steps: validate connectorPath if activities go to this manager, probe the
        /// connector, build the body, POST it, then parse "Result" from the JSON reply into
        /// ACTIVITY_RESULT. Any exception, including a reply without the expected fields, is caught
        /// and returns ERROR.
        /// </summary>
        public override ACTIVITY_RESULT AddActivity(ActivityData obj, object oSessionArgument, ref string sErr, DbConnection conn = null, DbTransaction trans = null)
        {
            try
            {
                ACTIVITY_RESULT res = ACTIVITY_RESULT.ERROR;
                if (m_bActivitiesToDM)
                {
                    // Relative or malformed values such as "host:port" without a scheme fail the
                    // absolute URI check. This only happens when the connector_path setting had no
                    // scheme, because SetSettings normally adds one.
                    if (string.IsNullOrEmpty(connectorPath) || !Uri.TryCreate(connectorPath, UriKind.Absolute, out _))
                    {
                        sErr = "Invalid IP address for CCURE Connector Service. Please validate the CCURE Connector Service IP address and port in the setup form.";
                        return ACTIVITY_RESULT.OFFLINE_ERROR;
                    }
                }

                RaiseLoggedEvent("Entering Activity Processing", LOG_TYPE.DEBUG);

                // This call also builds or refreshes connectorApi, which the POST below depends
                // on.
                if (!GetConnectorStatus(ref sErr, false)) { return ACTIVITY_RESULT.OFFLINE_ERROR; }

                RestRequest request = new RestRequest(activityPushRoute, Method.POST, DataFormat.Json);

                JObject body = PrepareActivity(obj, ref res, ref sErr, conn, trans);
                // On a null body, PrepareActivity has already set res and sErr, for example NAK
                // when a door or zone is not from CCURE.
                if (body == null)
                {
                    return res;
                }

                request.AddJsonBody(body.ToString());
                // The reply body is expected to be a JSON object with a "Result" field naming an
                // ACTIVITY_RESULT member and, when it is not OK, an "Error" field.
                JObject result = JObject.Parse(connectorApi.Execute(request).Content.ToString());

                // Enum.TryParse accepts member names as well as numeric strings, so a reply of
                // "OK" or the matching number both parse.
                bool pass = Enum.TryParse(result["Result"].ToString(), out res);
                if (res != ACTIVITY_RESULT.OK)
                {
                    sErr = result["Error"].ToString();
                }
                // A parse failure overrides whatever value TryParse left in res, so an unreadable
                // result is always reported as ERROR.
                if (!pass)
                {
                    res = ACTIVITY_RESULT.ERROR;
                    RaiseLoggedEvent("Failed to parse result with data: " + result["Result"].ToString(), LOG_TYPE.ERROR);
                }
                return res;
            }
            catch (Exception ex)
            {
                sErr = "Error in add activity: " + modGeneral.GetExceptionText(ex, 25);
                return ACTIVITY_RESULT.ERROR;
            }
        }

        /// <summary>
        /// The order of reads matters. use_https is read before client_path and connector_path so
        /// both URLs get the right scheme, and enable_pagination is read before page_size, which
        /// picks the ApiGenerator page size. Flags stay unchanged when their key is absent.
        /// </summary>
        public override void SetSettings(Hashtable ht, cDb dbConn)
        {
            base.SetSettings(ht, dbConn);

            // Cleared first, so a settings table without client_path leaves the base path empty,
            // and CCURELogout then reports the client as not initialized.
            ApiGenerator.BasePath = "";
            if (ht.ContainsKey("use_https"))
            {
                m_bUseHTTPS = (bool)ht["use_https"];
            }
            if (ht.ContainsKey("client_path"))
            {
                ApiGenerator.BasePath = (m_bUseHTTPS ? "https://" : "http://") + (string)ht["client_path"] + "/victorwebservice";
            }

            // A stored session id is logged out when settings are applied. This runs after the
            // base path is set, because CCURELogout needs it, and the result is ignored.
            if (ht.ContainsKey("session_id"))
            {
                string sessionId = (string)ht["session_id"];
                string sErr = "";
                if (!string.IsNullOrEmpty(sessionId))
                {
                    CCURELogout(ref sErr, sessionId);
                }
            }

            // Both keys are needed. With only one, connectorPath keeps its previous value.
            if (ht.ContainsKey("connector_path") && ht.ContainsKey("connector_port"))
            {
                var httpPrefix = m_bUseHTTPS ? "https://" : "http://";
                connectorPath = httpPrefix + (string)ht["connector_path"] + ":" + ht["connector_port"]?.ToString();
            }

            // Get CCURE login info
            if (ht.ContainsKey("user_name"))
            {
                this.m_sUserName = (string)ht["user_name"];
            }

            if (ht.ContainsKey("password"))
            {
                this.m_sPassword = (string)ht["password"];
            }

            if (ht.ContainsKey("client_version"))
            {
                this.m_sClientVersion = (string)ht["client_version"];
            }

            if (ht.ContainsKey("download_pictures"))
            {
                this.m_bDownloadPictures = (bool)ht["download_pictures"];
            }

            if (ht.ContainsKey("personneltype_company"))
            {
                this.m_bPersonnelTypeForCompany = (bool)ht["personneltype_company"];
            }

            if (ht.ContainsKey("chuid_for_badge"))
            {
                this.m_bUseCHUID = (bool)ht["chuid_for_badge"];
            }

            if (ht.ContainsKey("ignored_disabled"))
            {
                this.m_bIgnoreDisabled = (bool)ht["ignored_disabled"];
            }

            if (ht.ContainsKey("enable_pagination"))
            {
                this.m_bEnablePagination = (bool)ht["enable_pagination"];
            }

            if (ht.ContainsKey("map_visitor"))
            {
                this.m_bMapVisitor = (bool)ht["map_visitor"];
            }

            if (ht.ContainsKey("split_sync"))
            {
                this.m_bSplitSync = (bool)ht["split_sync"];
            }

            if (ht.ContainsKey("use_v2_notifications"))
            {
                this.m_bUseV2Notifications = (bool)ht["use_v2_notifications"];
            }

            // The page size is stored either way, but ApiGenerator only receives it when
            // pagination is on. Otherwise it gets int.MaxValue. Without a page_size key,
            // ApiGenerator.PageSize is not touched at all.
            if (ht.ContainsKey("page_size"))
            {
                pageSize = int.Parse(ht["page_size"].ToString());
                if (m_bEnablePagination)
                {
                    ApiGenerator.PageSize = pageSize;
                }
                else
                {
                    ApiGenerator.PageSize = MAX_PAGES;
                }
            }

            if (ht.ContainsKey("keep_alive_mins"))
            {
                m_iKeepAliveMins = int.Parse(ht["keep_alive_mins"].ToString());
            }

            if (ht.ContainsKey("journal_hours"))
            {
                m_iHoursForJournal = int.Parse(ht["journal_hours"].ToString());
            }

            // An empty string leaves the profile id at its previous value, initially -1. A
            // non-numeric string makes int.Parse throw.
            if (ht.ContainsKey("default_clearance_user_profile") && !string.IsNullOrEmpty(ht["default_clearance_user_profile"].ToString()))
            {
                m_iDefaultClearanceProfileID = int.Parse(ht["default_clearance_user_profile"].ToString());
            }

            if (ht.ContainsKey("default_clearance_group"))
            {
                m_sClearanceGroup = ht["default_clearance_group"].ToString();
            }

            if (ht.ContainsKey("additional_udf_for_badge"))
            {
                this.m_sAdditionalUDF = ht["additional_udf_for_badge"].ToString();
            }

            if (ht.ContainsKey("doors_filter"))
            {
                this.m_sDoorFilter = ht["doors_filter"].ToString();
            }

            if (ht.ContainsKey("readers_filter"))
            {
                this.m_sReaderFilter = ht["readers_filter"].ToString();
            }

            if (ht.ContainsKey("trim_chuid"))
            {
                this.m_bTrimCHUID = (bool)ht["trim_chuid"];
            }

            // Only tables with a saved key are overwritten. The others keep the epoch or the value
            // from an earlier call.
            foreach (string table in tableNames)
            {
                string tableLastModified = table + "_last_modified";
                if (ht.ContainsKey(tableLastModified))
                {
                    m_dlastModifiedTimes[tableLastModified] = DateTime.Parse(ht[tableLastModified].ToString());
                }
            }

            if (ht.ContainsKey("customFields"))
            {
                Hashtable customFields = ht["customFields"] as Hashtable;

                if (customFields != null)
                {
                    m_htCustomFields = customFields;

                    // Reset to the defaults before custom field keys are added, so calling
                    // SetSettings again does not pile up duplicate names.
                    m_lUserDisplayProperties = new List<string>() { { "MiddleName" }, { "CanHost" }, { "PersonnelTypeID" }, { "LastModifiedTime" } };
                    foreach (string sField in m_htCustomFields.Keys)
                    {
                        m_lUserDisplayProperties.Add(sField);
                    }
                }
            }

            // ApiGenerator is given this instance only after all fields are set.
            this.m_htSettings = ht;
            ApiGenerator.DMInstance = this;
        }

        /// <summary>
        /// Resolves local ids to CCURE external ids and returns the JSON body for the connector, or
        /// null with aRet and sErr set. A door or zone id that is not numeric gives NAK, while a
        /// user without a CCURE id is sent as -1. Exceptions give ERROR.
        /// </summary>
        public JObject PrepareActivity(ActivityData obj, ref ACTIVITY_RESULT aRet, ref string sErr, DbConnection conn, DbTransaction trans)
        {
            bool isEntry = false;
            bool isMuster = false;
            int zone = obj.zone_end_id;
            int door = obj.door_id;
            int reader = obj.reader_id;

            try
            {
                // Only activities from a reader with no door need the lookup. A reader id of -1
                // skips it, and the door stays 0 or negative.
                if (door <= 0 && (reader != -1))
                {
                    door = g_dbConn.ExecuteScalarQuery("SELECT door_id from readers where id=" + reader.ToString(), "", conn, trans, ref sErr);
                }
                if (obj.GetType() == typeof(MusterActivityData))
                {
                    isMuster = true;
                }
                System.Data.DataRowCollection rows = null;
                System.Data.DataRow r = null;
                // The door row is only needed when the activity crosses zones. For same-zone
                // activity r stays null, isEntry stays false and the reader keeps its original id.
                if (obj.zone_start_id != obj.zone_end_id)
                {
                    rows = g_dbConn.GetDataRowsBySQL("SELECT * from doors where id=" + door.ToString(), conn, trans, ref sErr);
                    if (rows == null)
                    {
                        sErr = "DB Lookup failed for doors";
                        aRet = ACTIVITY_RESULT.REJECT;
                        return null;
                    }
                    // Zero or several matching doors are treated as NAK rather than as a lookup
                    // failure.
                    if (rows.Count != 1)
                    {
                        sErr = "failed, door count was not 1";
                        aRet = ACTIVITY_RESULT.NAK;
                        return null;
                    }
                    r = rows[0];
                }
                if (r != null)
                {
                    // Entry means the door's zone_2 is the end zone. For example, with zone_2_id 7
                    // and zone_end_id 7, isEntry is true and the entry reader is chosen. Verify
                    // activities always use the entry reader.
                    isEntry = modGeneral.NullToInteger(r["zone_2_id"], INVALID_ID) == obj.zone_end_id;
                    if (isEntry || obj.GetType() == typeof(VerifyActivityData))
                    {
                        reader = modGeneral.NullToInteger(r["external_entry_reader_id"], INVALID_ID);
                    }
                    else
                    {
                        reader = modGeneral.NullToInteger(r["external_exit_reader_id"], INVALID_ID);
                    }
                }

                // The area is the end zone's external id with the prefix removed. It must parse as
                // an integer, or the activity is NAKed.
                string areaid = RemoveDMPrefix(g_dbConn.GetFieldFromID(zone, "zones", "external_id", "", conn, trans, "id", "", true));
                int val;
                if (string.IsNullOrEmpty(areaid) || !int.TryParse(areaid, out val))
                {
                    sErr = "End Zone or External Muster Zone is not from CCURE with ID: " + zone.ToString();
                    aRet = ACTIVITY_RESULT.NAK;
                    return null;
                }
                // This uses the door after the reader-based lookup above, so a reader-only
                // activity is resolved through its door.
                string doorid = RemoveDMPrefix(g_dbConn.GetFieldFromID(door, "doors", "external_id", "", conn, trans, "id", "", true));

                if (string.IsNullOrEmpty(doorid) || !int.TryParse(doorid, out val))
                {
                    sErr = "Door is not from CCURE with ID: " + door.ToString();
                    aRet = ACTIVITY_RESULT.NAK;
                    return null;
                }

                // An unknown or non-numeric user id is not an error. It is sent as "-1", so
                // activity for unmatched badges still goes to the connector.
                string userid = RemoveDMPrefix(g_dbConn.GetFieldFromID(obj.user_id, "users", "external_id", "", conn, trans, "id", "", true));
                if (string.IsNullOrEmpty(userid) || !int.TryParse(userid, out val))
                {
                    val = INVALID_ID;
                    userid = val.ToString();
                }

                // An empty badge number is replaced in place on the caller's object, so the change
                // remains visible after this method returns.
                if (obj.badge_no == string.Empty)
                {
                    obj.badge_no = INVALID_BADGE;
                }

                // The ids are sent as strings after the prefix is removed, and the timestamp and
                // notes are passed through as given.
                JObject body = new JObject
                {
                    { "is_entry", isEntry },
                    { "is_muster", isMuster },
                    { "entry_granted",obj.entry_granted },
                    { "user_id", userid },
                    { "badge_no", obj.badge_no },
                    { "door_id", doorid },
                    { "area_id", areaid },
                    { "timestamp", obj.timestamp },
                    { "notes", obj.notes }
                };
                return body;
            }
            catch (Exception ex)
            {
                sErr = "Error in preparing to send activity: " + modGeneral.GetExceptionText(ex, 25);
                aRet = ACTIVITY_RESULT.ERROR;
                return null;
            }
        }

        /// <summary>
        /// The handlers are detached before reconnecting so the failed hub cannot raise events into
        /// this manager again.
        /// </summary>
        private void OnSignalRConnectionError(Exception ex)
        {
            RaiseLoggedEvent("SignalR failed to connect with exception: " + modGeneral.GetExceptionText(ex, 25), LOG_TYPE.ERROR);
            // This uses the current hub field. If a reconnection has already replaced it, the new
            // hub's handlers are the ones removed.
            hub.StateChanged -= OnSignalRConnectionChanged;
            hub.Error -= OnSignalRConnectionError;
            BeginSignalRReconnection();
        }

        /// <summary>
        /// async void because it is an event handler. Exceptions from RegisterNotifications are not
        /// observed by the caller that raised the event.
        /// </summary>
        private async void OnSignalRConnectionChanged(StateChange stateChange)
        {
            switch (stateChange.NewState)
            {
                case Microsoft.AspNet.SignalR.Client.ConnectionState.Connected:
                    // Notifications are registered only once the hub reports Connected, which
                    // follows the Start call in StartSignalRConnection.
                    if (await RegisterNotifications())
                    {
                        RaiseLoggedEvent("Successfully getting realtime updates from CCURE", LOG_TYPE.DEBUG);
                    }
                    break;
                case Microsoft.AspNet.SignalR.Client.ConnectionState.Disconnected:
                    RaiseLoggedEvent("SignalR Connection disconnected, attempting to reconnect...", LOG_TYPE.ERROR);
                    hub.StateChanged -= OnSignalRConnectionChanged;
                    hub.Error -= OnSignalRConnectionError;
                    BeginSignalRReconnection();
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Order: dispose the old hub, build a new one with handlers and proxy, make sure a session
        /// exists, optionally add the session cookie, then start. The task from Start is not
        /// awaited, so the method returns before the connection completes, and the outcome arrives
        /// through the handlers subscribed here.
        /// </summary>
        private bool StartSignalRConnection(ref string sErr)
        {
            bool loggedIn = true;
            try
            {
                // Disposing first means a repeated start does not leave an earlier connection
                // open.
                hub?.Dispose();
                hub = new HubConnection(ApiGenerator.BasePath);
                hub.StateChanged += OnSignalRConnectionChanged;
                hub.Error += OnSignalRConnectionError;
                myhubproxy = hub.CreateHubProxy("TypeNotificationHub");

                loggedIn = BeginSession(ref sErr);
                if (!loggedIn)
                {
                    return false;
                }

                // Check that we are connected first to ensure we have session key
                if (string.IsNullOrEmpty(ApiGenerator.SessionId))
                {
                    sErr = "Not connected so unable to register SignalR notifications";
                    return false;
                }

                // Need to manually update the cookie for CCUREs V2 notifications
                if (m_bUseV2Notifications)
                {
                    if (hub.CookieContainer == null)
                    {
                        hub.CookieContainer = new System.Net.CookieContainer();
                    }
                    // The cookie is scoped to the host of the REST base path, so it is sent on the
                    // hub connection to that same host.
                    var removeHint = new Uri(ApiGenerator.BasePath).Host;
                    var newCookie = new System.Net.Cookie("hint", ApiGenerator.SessionId, "/", removeHint);
                    // DateTime.MinValue is the Cookie default and marks a cookie with no explicit
                    // expiry.
                    newCookie.Expires = DateTime.MinValue;
                    hub.CookieContainer.Add(newCookie);
                }

                // Start the connection
                hub.Start();
            }
            catch (Exception ex)
            {
                // StopSignalRConnection gets the same sErr, so if stopping also fails, its message
                // replaces this one.
                sErr = "Error in registering notifications: " + modGeneral.GetExceptionText(ex, 25);
                loggedIn = false;
                StopSignalRConnection(ref sErr);
            }

            return loggedIn;
        }

        /// <summary>
        /// Blocks on UnregisterNotifications through Result, then releases the subscription, clears
        /// the proxy's state entry, detaches handlers, and stops and disposes the hub. The first
        /// exception stops the sequence and returns false with a message.
        /// </summary>
        private bool StopSignalRConnection(ref string sErr)
        {
            bool loggedOut = true;
            try
            {
                // Result waits synchronously, and a failed task surfaces here as an exception that
                // the catch below handles.
                loggedOut = this.UnregisterNotifications().Result;
                if (myhubproxy != null)
                {
                    if (notifySub != null)
                    {
                        notifySub.Dispose();
                        notifySub = null;
                    }
                    myhubproxy["notifyTypeMessage"] = null;
                    myhubproxy = null;
                }
                if (hub != null)
                {
                    // Handlers are removed before Stop so the Disconnected state it causes does
                    // not start a reconnection.
                    hub.StateChanged -= OnSignalRConnectionChanged;
                    hub.Error -= OnSignalRConnectionError;
                    hub.Stop();
                    hub.Dispose();
                }
            }
            catch (Exception ex)
            {
                loggedOut = false;
                sErr = "Error in stopping SignalR Connection: " + modGeneral.GetExceptionText(ex, 25);
            }
            return loggedOut;
        }
    }
}
