/*
 * Connects the data manager framework to the CYVELIN service through CYVELINApi. A full or
 * single-list sync pulls terminals, permits, badges, time ranges and calendars, maps each JSON
 * object into BaseData records, raises them as updates, and then raises removals for stored rows
 * that are no longer present. Order matters because later mappers look up database ids of records
 * raised earlier, so access data, cardholders, timezones and holidays come before groups data.
 * Access activity is turned into a permit or badge transaction and sent to the API, and an OWIN
 * event server is started when watching begins. UpdateEventBadge refreshes one badge or permit and
 * its group links, and GetStatus lazily creates and logs in the shared api object that the other
 * calls use.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Diagnostics;
using System.Linq;
using System.Windows.Forms;
using DataManagerBase;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json.Linq;
using CyvaRo.Api;
using CyvaRo.Events;
using CyvaRo.Objects;
using Ralvaria.Models;
using Ralvaria.Utilities;
using static Ralvaria.Utilities.Logging;

namespace CyvaRo {
    /// <summary>
    /// External ids are built as GetExternalIDPrefix() plus a source id, with P_ for permits, B_
    /// for badges and _S/_E for the two zones of a terminal. The same strings are rebuilt later as
    /// database lookup keys, so changing one format means changing every lookup that recreates it.
    /// </summary>
    public class CYVELINDataManager : cBaseDataManager {
        /// <summary>
        /// Created on the first GetStatus call. AddActivity and UpdateEventBadge use it directly
        /// without calling GetStatus, so GetStatus must have run before them.
        /// </summary>
        public CYVELINApi api;
        /// <summary>
        /// OWIN host returned by WebApp.Start in RunEventServer and disposed in StopWatchingTables.
        /// </summary>
        IDisposable eventServer = null;

        /// <summary>
        /// Kept as text from settings and parsed only in StartEventServer, so a bad port shows up
        /// when watching starts rather than when settings are applied.
        /// </summary>
        string m_sEventServerPort = "";
        string m_sEventServerIP = "";

        /// <summary>
        /// Marks records from objects that carry a barcodeId, while B_ marks the rest. For source
        /// id 42 the user and badge external_id become GetExternalIDPrefix() + "P_42" or
        /// GetExternalIDPrefix() + "B_42".
        /// </summary>
        public const string CYVELIN_PREFIX_PERMIT = "P_";
        public const string CYVELIN_PREFIX_BADGE = "B_";
        /// <summary>
        /// Suffixes for the two zones built per terminal. Terminal 7 yields ...7_S and ...7_E, and
        /// MapDoor rebuilds both strings to find the zone ids.
        /// </summary>
        public const string CYVELIN_START_ZONE_ID = "_S";
        public const string CYVELIN_END_ZONE_ID = "_E";
        /// <summary>
        /// Sentinel for a missing id. It also equals the -1 that List.FindIndex returns, which
        /// MapTimezoneInterval relies on.
        /// </summary>
        public const int INVALID_ID = -1;
        /// <summary>
        /// Compared with the JSON status field. Any other status marks a badge invalid, a user
        /// inactive or a door deleted.
        /// </summary>
        public const string CYVELIN_ENABLED_OBJECT = "ENABLED";
        /// <summary>
        /// Format for door deleted_at values, which are written in UTC.
        /// </summary>
        private const string ISO_8601_FORMAT = "yyyy-MM-ddTHH:mm:ss";
        public const string CYVELIN_XPRESSENTRY_CHANNEL_ID = "6";

        /// <summary>
        /// Sent as transaction_type: the first for granted entries, the second for denied ones.
        /// </summary>
        public const string CYVELIN_TRANSACTION_SUCCESS = "T";
        public const string CYVELIN_TRANSACTION_FAILURE = "A";

        /// <summary>
        /// Sent in transactions as a two-digit code. AddActivity prefixes the value with 0, so
        /// CARD_DENIED becomes "04".
        /// </summary>
        public enum CYVELINStatusID {
            UNKNOWN = 0,
            SUCCESS = 1,
            CHAR_DNE = 2,
            CARD_DNE = 3,
            CARD_DENIED = 4,
            CARD_DISABLED = 5,
            CARD_TIME_OUT = 6
        }

        /// <summary>
        /// Signature for the mappers passed to MapData. Each returns zero or more records for one
        /// JSON object, or null to contribute nothing.
        /// </summary>
        public delegate List<BaseData> MapFunction( JObject objectData, Hashtable relatedData = null );
        public delegate void RaiseUpdated( List<BaseData> data );
        /// <summary>
        /// Used by CheckForDeletedRecords to report the records that GetDeletedRecords returns.
        /// </summary>
        public delegate void RaiseRemoved( List<BaseData> data );

        /// <summary>
        /// Reset by the constructor, GetStatus and SetSettings, so getInstance returns whichever
        /// manager last ran one of them.
        /// </summary>
        private static CYVELINDataManager m_Instance;

        public CYVELINDataManager() {
            setInstance( this );
        }

        public static CYVELINDataManager getInstance() {
            return m_Instance;
        }

        public static void setInstance( CYVELINDataManager dm ) {
            m_Instance = dm;
        }

        public override modDataManagerEnums.DATAMANAGER_TYPE GetDataManagerType() {
            return modDataManagerEnums.DATAMANAGER_TYPE.CYVELIN;
        }

        /// <summary>
        /// Returns true when the api is logged in. The first call creates the api and logs in;
        /// later calls check the connection and log in again only if that check fails. sErr is
        /// cleared first, so afterwards it holds only this call's error.
        /// </summary>
        public override bool GetStatus( ref string sErr ) {
            bool ret = false;
            sErr = "";
            if( api == null ) {
                api = new CYVELINApi();
                ret = api.Login( ref sErr );
            }
            else {
                ret = api.CheckConnection( ref sErr );
                if( !ret ) {
                    ret = api.Login( ref sErr );
                }
            }
            setInstance( this );
            return ret;
        }

        /// <summary>
        /// The settings hashtable is passed by ref, so the form can replace m_htSettings itself.
        /// </summary>
        public override DialogResult ShowSettingsForm() {
            CYVELINSettingsForm form = new CYVELINSettingsForm();
            return form.ShowCYVELINSetup( ref m_htSettings, g_dbConn );
        }

        /// <summary>
        /// Copies the connection settings into CYVELINApiHelper's static properties and keeps the
        /// event server address on this instance. A missing key leaves the earlier value in place.
        /// </summary>
        public override void SetSettings( Hashtable ht, cDb dbConn ) {
            base.SetSettings( ht, dbConn );
            if( ht.ContainsKey( "base_path" ) ) {
                CYVELINApiHelper.BaseUrl = ht[ "base_path" ].ToString();
            }
            if( ht.ContainsKey( "user_name" ) ) {
                CYVELINApiHelper.Username = ht[ "user_name" ].ToString();
            }
            if( ht.ContainsKey( "password" ) ) {
                CYVELINApiHelper.Password = ht[ "password" ].ToString();
            }
            // An empty page_size is ignored; a non-numeric one makes int.Parse throw
            // FormatException.
            if( ht.ContainsKey( "page_size" ) && !string.IsNullOrEmpty( ht[ "page_size" ].ToString() ) ) {
                CYVELINApiHelper.PageSize = int.Parse( ht[ "page_size" ].ToString() );
            }
            if( ht.ContainsKey( "server_ip" ) ) {
                m_sEventServerIP = ht[ "server_ip" ].ToString();
            }
            // An empty port keeps the previous value; validation happens in StartEventServer.
            if( ht.ContainsKey( "server_port" ) && !string.IsNullOrEmpty( ht[ "server_port" ].ToString() ) ) {
                m_sEventServerPort = ht[ "server_port" ].ToString();
            }
            setInstance( this );
        }

        /// <summary>
        /// Logs in before starting the event server. A login failure is logged as critical and the
        /// server is not started.
        /// </summary>
        public override void StartWatchingTables() {
            base.StartWatchingTables();

            string sErr = "";
            bool success = GetStatus( ref sErr );
            if( !success ) {
                RaiseLoggedEvent( "Error on Login: " + sErr, LOG_TYPE.CRITICAL );
            }
            else {
                sErr = "";
                success = StartEventServer( ref sErr );
                if( success ) {
                    RaiseLoggedEvent( "CYVELIN Event Server Running.", LOG_TYPE.WARNING );
                }
                else {
                    RaiseLoggedEvent( "Error Creating Event Server: " + sErr, LOG_TYPE.CRITICAL );
                }
            }
        }

        /// <summary>
        /// Disposing stops the OWIN host. The stopped message is logged even when no server was
        /// started.
        /// </summary>
        public override void StopWatchingTables() {
            base.StopWatchingTables();

            eventServer?.Dispose();
            RaiseLoggedEvent( "CYVELIN Event Server Stopped.", LOG_TYPE.WARNING );
        }

        /// <summary>
        /// Syncs only the entities that feed the given list, after a connection check. BADGES runs
        /// the full UpdateTables rather than only the card holders. A list without a case appends
        /// to sErr and returns false.
        /// </summary>
        public override bool UpdateSingleTable(object sender, modDataManagerEnums.LISTS listName, bool bPartial, ref string sErr, ref object oPreviousSyncData)
        {
            // sErr is appended to here rather than replaced, so text the caller passed in is kept.
            bool ret = GetStatus( ref sErr );
            if( !ret ) {
                sErr += "Single Table Sync Failure. Please re-login.";
                return ret;
            }
            switch( listName ) {
                case modDataManagerEnums.LISTS.BADGES:
                    ret = UpdateTables( sender );
                    break;

                case modDataManagerEnums.LISTS.READER_ACCESS_UPSERTS:
                case modDataManagerEnums.LISTS.BACKUP_READER_ACCESS_UPSERTS:
                case modDataManagerEnums.LISTS.READER_ACCESS:
                case modDataManagerEnums.LISTS.TWO_PERSON_ONE_READER_REQUESTS:
                    ret = UpdateAccess( ref sErr );
                    break;

                case modDataManagerEnums.LISTS.BADGE_ACCESS:
                case modDataManagerEnums.LISTS.ZONE_GUARDS:
                case modDataManagerEnums.LISTS.MUSTER_CARDS:
                case modDataManagerEnums.LISTS.SYSTEM_USERS:
                    ret = UpdateCardHolders( ref sErr );
                    break;

                case modDataManagerEnums.LISTS.HOLIDAYS:
                    ret = UpdateHolidays( ref sErr );
                    break;

                case modDataManagerEnums.LISTS.GROUPS_READERS:
                case modDataManagerEnums.LISTS.GROUPS_USERS:
                    ret = UpdateGroupsData( ref sErr );
                    break;

                case modDataManagerEnums.LISTS.TIMEZONE_INTERVALS:
                case modDataManagerEnums.LISTS.TIMEZONES:
                    ret = UpdateTimezones( ref sErr );
                    break;

                default:
                    sErr += "Single Table Sync Unimplemented for table: " + listName.ToString();
                    return false;
            }
            return ret;
        }

        /// <summary>
        /// Runs the full sync in dependency order. Groups, zones, readers and doors come first,
        /// then users and badges, whose group links look up groups. Timezones and holidays follow,
        /// and groups data comes last because its mappers look up readers, timezones, groups and
        /// holidays by id. Each step runs only if every earlier one succeeded, and any failure is
        /// logged as critical with the accumulated sErr.
        /// </summary>
        public override bool UpdateTables( object sender ) {
            string sErr = "";
            bool ret = GetStatus( ref sErr );
            if( !ret ) {
                sErr = "Connection failed, " + sErr;
            }

            if( ret ) {
                ret = UpdateAccess( ref sErr );
            }
            if( ret ) {
                ret = UpdateCardHolders( ref sErr );
            }
            if( ret ) {
                ret = UpdateTimezones( ref sErr );
            }
            if( ret ) {
                ret = UpdateHolidays( ref sErr );
            }
            if( ret ) {
                ret = UpdateGroupsData( ref sErr );
            }
            if( !ret ) {
                RaiseLoggedEvent( "Full sync failed, " + sErr, LOG_TYPE.CRITICAL );
            }
            return ret;
        }

        #region AddActivity

        /// <summary>
        /// Sends one access event to the API as a transaction. Muster and verify activities return
        /// SUCCESS without contacting the API; the check compares exact types, so subclasses of
        /// them are still sent. A missing or duplicate badge row only logs a warning, but a missing
        /// door row fails with ERROR_XPE and a failed query fails with ERROR_DATABASE.
        /// </summary>
        public override modXPEModelDataTypes.ACTIVITY_RESULT AddActivity( ActivityData obj, object oSessionArgument, ref string sErr, DbConnection conn = null, DbTransaction trans = null ) {
            if( obj.GetType() == typeof( MusterActivityData ) || obj.GetType() == typeof( VerifyActivityData ) ) {
                return modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS;
            }

            DateTimeOffset dto = obj.timestamp.ToLocalTime();
            // Milliseconds since the Unix epoch, the same unit MapBadge reads back with
            // FromUnixTimeMilliseconds.
            Int64 timestamp = dto.ToUnixTimeMilliseconds();
            string badge_data = "";
            string external_id = "";
            string location_id = "";
            int channel_id = INVALID_ID;
            string raw_badge_data = "";

            string badgeSQL = "SELECT external_data, external_data_2, raw_badge_data FROM badges WHERE id = " + obj.badge_id.ToString();
            string doorSQL = "SELECT external_id, external_data FROM doors WHERE id = " + obj.door_id.ToString();
            // badges.external_data holds what MapBadge stores there, which it fills only for
            // non-permit badges. external_data_2 holds the source id, which is read here as the
            // channel.
            DataRowCollection badgeRows = g_dbConn.GetDataRowsBySQL( badgeSQL, conn, trans, ref sErr );
            if( badgeRows == null ) {
                return modXPEModelDataTypes.ACTIVITY_RESULT.ERROR_DATABASE;
            }
            else if( badgeRows.Count != 1 ) {
                RaiseLoggedEvent( "Unknown Badge, sending empty badge data.", LOG_TYPE.WARNING );
            }
            else {
                DataRow badgeRow = badgeRows[ 0 ];
                badge_data = modGeneral.NullToString( badgeRow[ "external_data" ], "" );
                channel_id = modGeneral.NullToInteger( badgeRow[ "external_data_2" ], INVALID_ID );
                raw_badge_data = modGeneral.NullToString( badgeRow[ "raw_badge_data" ], "" );
            }
            DataRowCollection doorRows = g_dbConn.GetDataRowsBySQL( doorSQL, conn, trans, ref sErr );
            if( doorRows == null ) {
                return modXPEModelDataTypes.ACTIVITY_RESULT.ERROR_DATABASE;
            } else if( doorRows.Count != 1 ) {
                sErr = "Activity invalid door data.";
                return modXPEModelDataTypes.ACTIVITY_RESULT.ERROR_XPE;
            }
            DataRow doorRow = doorRows[ 0 ];
            // location_id comes from the door's external_id, which MapDoor builds as
            // GetExternalIDPrefix() plus terminalId, passed through RemoveDMPrefix. external_id
            // comes from the door's external_data, which MapDoor sets to readerId.
            location_id = RemoveDMPrefix( modGeneral.NullToString( doorRow[ "external_id" ], "" ) );
            external_id = modGeneral.NullToString( doorRow[ "external_data" ], "" );

            // Empty badge data covers both permits and badges without a unique row. In either case
            // the raw data sent is the activity's badge_no.
            if( string.IsNullOrEmpty( badge_data ) ) { //unknown badge
                raw_badge_data = obj.badge_no;
            }
            string transaction_type;
            CYVELINStatusID statusID;
            if( obj.entry_granted ) {
                transaction_type = CYVELIN_TRANSACTION_SUCCESS;
                statusID = CYVELINStatusID.SUCCESS;
            }
            else {
                transaction_type = CYVELIN_TRANSACTION_FAILURE;
                // A denied entry gets its reason code from CYVELINApi.GetCyvelinStatusCode, based
                // on the activity.
                statusID = CYVELINApi.GetCyvelinStatusCode( obj );
            }

            // SUCCESS (1) gives "01" and CARD_TIME_OUT (6) gives "06". Every enum value is below
            // 10, so the result is always two characters.
            string cyvelinStatusCode = "0" + ((int)statusID).ToString();
            Transaction transaction;
            // The channel is sent as text, so a badge without a unique row sends "-1" from
            // INVALID_ID.
            if( string.IsNullOrEmpty(badge_data) ) {
                transaction = new PermitTransaction( transaction_type, timestamp, location_id, external_id,
                    channel_id.ToString(), raw_badge_data, cyvelinStatusCode );
            } else {
                transaction = new BadgeTransaction( transaction_type, timestamp, badge_data, location_id,
                    external_id, channel_id.ToString(), raw_badge_data, cyvelinStatusCode );
            }
            return api.ProcessTransaction( transaction, ref sErr );
        }

        #endregion

        #region Sync

        /// <summary>
        /// Runs mapFunction over each object and concatenates the non-null results. A null or empty
        /// array yields an empty list, never null. Each element is cast to JObject, so an array
        /// holding other token types throws InvalidCastException.
        /// </summary>
        public List<BaseData> MapData( JArray objectsJson, MapFunction mapFunction, Hashtable related = null ) {
            List<BaseData> ret = new List<BaseData>();
            if( objectsJson != null && objectsJson.HasValues ) {
                foreach( JObject objJson in objectsJson ) {
                    List<BaseData> data = mapFunction( objJson, related );
                    if( data != null ) {
                        ret.AddRange( data );
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Passes tableName and the freshly mapped list to GetDeletedRecords. The removal is raised
        /// only when that call returns a non-empty list, so a null or empty result raises nothing.
        /// </summary>
        public void CheckForDeletedRecords( string tableName, List<BaseData> objects, RaiseRemoved raiseRemovedFunction ) {
            List<BaseData> removedObjects = GetDeletedRecords( tableName, objects );
            if( removedObjects != null && removedObjects.Count > 0 ) {
                raiseRemovedFunction( removedObjects );
            }
        }

        /// <summary>
        /// Syncs permits first and then every page of badges, raising users, badges, group links
        /// and pictures page by page. The permit results seed the running lists, so the deletion
        /// checks at the end see permits and badges together. Any empty badge page returns false
        /// before the deletions run.
        /// </summary>
        public bool UpdateCardHolders( ref string sErr ) {
            int curPage = 1;
            int totalPages;
            bool isAccess = false;

            List<BaseData> newUsers = new List<BaseData>();
            List<BaseData> newBadges = new List<BaseData>();
            List<BaseData> newGroupsUsers = new List<BaseData>();
            List<BaseData> newPictures = new List<BaseData>();

            bool permitSuccess = UpdatePermits( ref newUsers, ref newBadges, ref newGroupsUsers, ref sErr );
            // UpdatePermits returns true only when it collected at least one user, so this early
            // return happens exactly when the permit sync failed.
            if( !permitSuccess || newUsers.Count == 0 ) {
                return permitSuccess;
            }

            isAccess = true;
            // The flag is true here; UpdatePermits passes false before paging through GetPermits.
            totalPages = api.GetTotalPages( isAccess, ref sErr );
            // When totalPages is 0 the loop is skipped. newUsers still holds the permit users, so
            // the method continues to the deletion checks.
            for( ; curPage <= totalPages; ++curPage ) {
                JArray badgesJSON = api.GetBadges( curPage, ref sErr );
                List<BaseData> users = new List<BaseData>();
                List<BaseData> badges = new List<BaseData>();
                List<BaseData> groupsUsers = new List<BaseData>();
                List<BaseData> pictures = new List<BaseData>();

                if( badgesJSON == null || !badgesJSON.HasValues ) {
                    return false;
                }

                users.AddRange( MapData( badgesJSON, MapUser ) );
                if( users.Count > 0 ) {
                    RaiseUsersUpdated( users );
                    newUsers.AddRange( users );
                }
                // Rebuilt after this page's users are raised, so MapBadge and MapGroupsUsers can
                // resolve user ids from it. Keys missing from it fall back to a database lookup
                // for each record.
                Hashtable usersTable = GetTableMappingsIntoHashTable( "users", "external_id" );
                
                badges.AddRange( MapData( badgesJSON, MapBadge, usersTable ) );
                if( badges.Count > 0 ) {
                    RaiseBadgesUpdated( badges );
                    newBadges.AddRange( badges );
                }

                groupsUsers.AddRange( MapData( badgesJSON, MapGroupsUsers, usersTable ) );
                if( groupsUsers.Count > 0 ) {
                    RaiseGroupsUsersUpdated( groupsUsers );
                    newGroupsUsers.AddRange( groupsUsers );
                }

                // Pictures are mapped without the user table. MapPicture returns null for an empty
                // photoContent, and MapData drops that result.
                pictures.AddRange( MapData( badgesJSON, MapPicture ) );
                if( pictures.Count > 0 ) {
                    RaisePicturesUpdated( pictures );
                    newPictures.AddRange( pictures );
                }

                // Page 3 of 4, for example, logs 75%.
                double progress = ( (double)curPage / (double)totalPages ) * 100;
                RaiseLoggedEvent( "Badge Sync Progress = " + progress + "% Complete.", LOG_TYPE.DEBUG );
            }
            if( newUsers.Count == 0 ) {
                sErr += "No badges found.\n";
                return false;
            }

            // Run once on the merged permit and badge lists after all pages are done.
            CheckForDeletedRecords( "users", newUsers, RaiseUsersRemoved );
            CheckForDeletedRecords( "badges", newBadges, RaiseBadgesRemoved );
            CheckForDeletedRecords( "groups_users", newGroupsUsers, RaiseGroupsUsersRemoved );
            CheckForDeletedRecords( "pictures", newPictures, RaisePicturesRemoved );

            RaiseLoggedEvent( "Successfully updated users, badges, pictures, and user permissions.", LOG_TYPE.DEBUG );

            return true;
        }

        /// <summary>
        /// Pages through permits, raising users, badges and group links for each page and appending
        /// them to the caller's lists. The local lists are cleared after each page, so every page
        /// is raised once while the caller's lists keep growing. Returns false on an empty page or
        /// when no users were collected.
        /// </summary>
        public bool UpdatePermits(ref List<BaseData> users, ref List<BaseData> badges, ref List<BaseData> groups_users, ref string sErr)
        {
            List<BaseData> newUsers = new List<BaseData>();
            List<BaseData> newBadges = new List<BaseData>();
            List<BaseData> newGroupsUsers = new List<BaseData>();
            int curPage = 1;
            bool isAccess = false;
            int totalPages;  

            // When totalPages is 0 or less the loop is skipped. With the empty lists that
            // UpdateCardHolders passes, the method then returns false with "No badges found."
            totalPages = api.GetTotalPages( isAccess, ref sErr );
            for ( ; curPage <= totalPages; ++curPage ) {

                JArray badgesJSON = api.GetPermits( curPage, ref sErr );

                if ( badgesJSON == null || !badgesJSON.HasValues ) {
                    return false;
                }

                newUsers.AddRange( MapData( badgesJSON, MapUser ) );
                if ( newUsers.Count > 0 ) {
                    RaiseUsersUpdated( newUsers );
                    users.AddRange( newUsers );
                    newUsers.Clear();
                }

                Hashtable usersTable =
                  GetTableMappingsIntoHashTable( "users", "external_id" );

                newBadges.AddRange( MapData( badgesJSON, MapBadge, usersTable ) );
                if ( newBadges.Count > 0 ) {
                    RaiseBadgesUpdated( newBadges );
                    badges.AddRange( newBadges );
                    newBadges.Clear();
                }

                newGroupsUsers.AddRange( MapData( badgesJSON, MapGroupsUsers, usersTable ) );
                if( newGroupsUsers.Count > 0 ) {
                    RaiseGroupsUsersUpdated( newGroupsUsers );
                    groups_users.AddRange( newGroupsUsers );
                    newGroupsUsers.Clear();
                }

                double progress = ( ( double )curPage / ( double )totalPages ) * 100;
                RaiseLoggedEvent( "Permit Sync Progress = " + progress.ToString() + "% Complete.", LOG_TYPE.DEBUG );
            }
            if ( users.Count == 0 ) {
                sErr += "No badges found.\n";
                return false;
            }

            RaiseLoggedEvent( "Successfully updated permits.", LOG_TYPE.DEBUG );

            return true;
        }

        /// <summary>
        /// Maps each terminal into one group, two zones, one reader and one door. Zones are raised
        /// before the zone table is read, so MapDoor can resolve both zone ids from the hashtable.
        /// Readers are raised before MapDoor looks up its entry reader by external_id.
        /// </summary>
        public bool UpdateAccess( ref string sErr ) {
            List<BaseData> newGroups = new List<BaseData>();
            List<BaseData> newReaders = new List<BaseData>();
            List<BaseData> newDoors = new List<BaseData>();
            List<BaseData> newZones = new List<BaseData>();
            // A null or empty terminal list returns false before anything is raised or checked for
            // deletion, so an empty response never removes existing groups, zones, readers or
            // doors.
            JArray terminalsJSON = api.GetTerminals( ref sErr );
            if( terminalsJSON == null || !terminalsJSON.HasValues ) {
                return false;
            }

            newGroups = MapData( terminalsJSON, MapGroup );
            if( newGroups.Count > 0 ) {
                RaiseGroupsUpdated( newGroups );
            }
            newZones  = MapData( terminalsJSON, MapZone );
            if( newZones.Count > 0 ) {
                RaiseZonesUpdated( newZones );
            }

            Hashtable zonesHashtable = GetTableMappingsIntoHashTable( "zones", "external_id" );

            newReaders = MapData( terminalsJSON, MapReader );
            if( newReaders.Count > 0 ) {
                RaiseReadersUpdated( newReaders );
            }
            newDoors  = MapData( terminalsJSON, MapDoor, zonesHashtable );
            if( newDoors.Count > 0 ) {
                RaiseDoorsUpdated( newDoors );
            }

            CheckForDeletedRecords( "groups", newGroups, RaiseGroupsRemoved );
            CheckForDeletedRecords( "zones", newZones, RaiseZonesRemoved );
            CheckForDeletedRecords( "readers", newReaders, RaiseReadersRemoved );
            CheckForDeletedRecords( "doors", newDoors, RaiseDoorsRemoved );

            RaiseLoggedEvent( "Successfully updated groups, zones, readers, and doors.", LOG_TYPE.DEBUG );

            return true;
        }

        /// <summary>
        /// Builds group-to-reader links from each terminal. It also builds group-to-holiday links
        /// for every stored holiday whose external_data equals the terminal's calendarId. Readers,
        /// timezones, groups and holidays must already be stored, because the mappers resolve them
        /// by database lookup.
        /// </summary>
        public bool UpdateGroupsData( ref string sErr ) {
            List<BaseData> newGroupsReaders = new List<BaseData>();
            List<BaseData> newGroupsHolidays = new List<BaseData>();
            JArray terminalsJSON = api.GetTerminals( ref sErr );
            if( terminalsJSON == null || !terminalsJSON.HasValues ) {
                return false;
            }

            newGroupsReaders = MapData( terminalsJSON, MapGroupsReaders );
            if( newGroupsReaders.Count > 0 ) {
                RaiseGroupsReadersUpdated( newGroupsReaders );
            }

            // One connection is opened for all holiday queries in the loop and closed after it.
            DbConnection conn = g_dbConn.CreateDbConnection( ref sErr );
            conn.Open();
            foreach( JObject terminalJSON in terminalsJSON ) {
                // calendarId 4, for example, matches holidays that MapHolidays stored with
                // external_data "4". Three such rows produce three group-holiday records for this
                // terminal. A non-numeric calendarId makes int.Parse throw.
                int holidaysId = int.Parse( terminalJSON[ "calendarId" ].ToString() );
                string sql = "SELECT id from holidays WHERE external_data = " + holidaysId.ToString();
                DataRowCollection rows = g_dbConn.GetDataRowsBySQL( sql, conn, null, ref sErr );
                foreach( DataRow row in rows ) {
                    if( row != null && row[ "id" ] != null ) {
                        List<BaseData> mappedGroupHolidays =
                            MapGroupsHolidays( terminalJSON, modGeneral.NullToInteger( row[ "id" ], INVALID_ID ) );
                        if( mappedGroupHolidays != null ) {
                            newGroupsHolidays.AddRange( mappedGroupHolidays );
                        }
                    }
                }
            }
            conn.Close();
            if( newGroupsHolidays.Count > 0 ) {
                RaiseGroupsHolidaysUpdated( newGroupsHolidays );
            }


            CheckForDeletedRecords( "groups_readers", newGroupsReaders, RaiseGroupsReadersRemoved );
            CheckForDeletedRecords( "groups_holidays", newGroupsHolidays, RaiseGroupsHolidaysRemoved );
            RaiseLoggedEvent( "Successfully updated groups_readers and groups_holidays.", LOG_TYPE.DEBUG );

            return true;
        }

        /// <summary>
        /// Timezones are raised before their intervals are mapped. A missing or empty range list
        /// fails with a message and raises nothing.
        /// </summary>
        public bool UpdateTimezones( ref string sErr ) {
            List<BaseData> newTimezones = new List<BaseData>();
            List<BaseData> newTimezoneIntervals = new List<BaseData>();
            JArray timeRanges = api.GetTimeRanges( ref sErr );
            if( timeRanges == null || !timeRanges.HasValues ) {
                sErr += "No time ranges found.";
                return false;
            }

            newTimezones = MapData( timeRanges, MapTimezone );
            if( newTimezones.Count > 0 ) {
                RaiseTimezonesUpdated( newTimezones ); //commit so MapTimezoneIntervals can find the data
            }

            newTimezoneIntervals = MapData( timeRanges, MapTimezoneInterval );
            if( newTimezoneIntervals.Count > 0 ) {
                RaiseTimezoneIntervalsUpdated( newTimezoneIntervals );
            }

            CheckForDeletedRecords( "time_zones", newTimezones, RaiseTimezonesRemoved );
            CheckForDeletedRecords( "timezone_intervals", newTimezoneIntervals, RaiseTimezoneIntervalsRemoved );
            RaiseLoggedEvent( "Successfully updated time zones and intervals.", LOG_TYPE.DEBUG );

            return true;
        }

        /// <summary>
        /// Flattens each calendar's days into holidays. A missing or empty calendar list returns
        /// false before any deletion check. A calendar whose mapping is null or empty is skipped.
        /// </summary>
        public bool UpdateHolidays( ref string sErr ) {
            List<BaseData> newHolidays = new List<BaseData>();
            JArray calendarsJSON = api.GetCalendars( ref sErr );
            if( calendarsJSON != null && calendarsJSON.HasValues ) {
                foreach( JObject calendarJSON in calendarsJSON ) {
                    List<BaseData> mappedHolidays = MapHolidays( calendarJSON );
                    if( mappedHolidays != null && mappedHolidays.Count > 0 ) {
                        newHolidays.AddRange( mappedHolidays );
                    }
                }

            } else {
                return false;
            }
            if( newHolidays.Count > 0 ) {
                RaiseHolidaysUpdated( newHolidays );
            }

            CheckForDeletedRecords( "holidays", newHolidays, RaiseHolidaysRemoved );
            RaiseLoggedEvent( "Successfully updated holidays.", LOG_TYPE.DEBUG );

            return true;
        }

        #endregion

        #region Map

        /// <summary>
        /// Maps one permit or badge JSON object to a single BadgeData. A barcodeId key marks a
        /// permit, which takes P_ and uses barcodeId as the badge number. Badges take B_,
        /// extendedId, universalId and version. The external_id equals the one MapUser gives the
        /// same object, and that is how user_id is found.
        /// </summary>
        public List<BaseData> MapBadge( JObject badge, Hashtable related = null ) {
            List<BaseData> ret = new List<BaseData>();
            if( badge == null || !badge.HasValues ) {
                return ret;
            }
            BadgeData badgeData = new BadgeData();
            string id = badge[ "id" ].ToString();
            if( badge.ContainsKey( "barcodeId" ) ) {
                badgeData.external_id = GetExternalIDPrefix() + CYVELIN_PREFIX_PERMIT + id;
                badgeData.badge_no = badge[ "barcodeId" ].ToString();
            }
            else {
                badgeData.external_id = GetExternalIDPrefix() + CYVELIN_PREFIX_BADGE + id;
                badgeData.badge_no = badge[ "extendedId" ].ToString();
                badgeData.raw_badge_data = badge[ "universalId" ].ToString();
                badgeData.external_data = badge[ "version" ].ToString();
            }
            badgeData.external_data_2 = id;
            // Validity fields are Unix milliseconds. DateTimeOffset.DateTime has unspecified kind,
            // which ToLocalTime treats as UTC, so the stored dates are local times.
            DateTimeOffset dtoActivation = DateTimeOffset.FromUnixTimeMilliseconds( long.Parse( badge[ "startValidity" ].ToString() ) );
            badgeData.activation_date = dtoActivation.DateTime.ToLocalTime();
            DateTimeOffset dtoExpiration = DateTimeOffset.FromUnixTimeMilliseconds( long.Parse( badge[ "endValidity" ].ToString() ) );
            badgeData.expiration_date = dtoExpiration.DateTime.ToLocalTime();
            // invalid holds the raw status text for any status other than ENABLED and stays unset
            // for ENABLED.
            if( badge[ "status" ].ToString() != CYVELIN_ENABLED_OBJECT ) {
                badgeData.invalid = badge[ "status" ].ToString();
            }
            // related is looked up by the badge's external_id and its value is parsed as an int.
            // When there is no table or the key is missing, the code falls back to GetIDFromField
            // on users.external_id.
            if( related == null || !related.ContainsKey( badgeData.external_id ) ) {
                badgeData.user_id = g_dbConn.GetIDFromField( badgeData.external_id, "users", "external_id" );
            }
            else {
                badgeData.user_id = int.Parse( related[ badgeData.external_id ].ToString() );
            }
            ret.Add( badgeData );
            return ret;
        }

        /// <summary>
        /// Builds one UserData per permit or badge object, with the same P_ or B_ external_id as
        /// MapBadge. active is true only when status is ENABLED.
        /// </summary>
        public List<BaseData> MapUser( JObject badge, Hashtable related = null ) {
            if( badge == null || !badge.HasValues ) {
                return null;
            }
            List<BaseData> newUsers = new List<BaseData>();
            UserData userData = new UserData();
            string id =  badge[ "id" ].ToString();
            if( badge.ContainsKey( "barcodeId" ) ) {
                userData.external_id = GetExternalIDPrefix() + CYVELIN_PREFIX_PERMIT + id;
            }
            else {
                userData.external_id = GetExternalIDPrefix() + CYVELIN_PREFIX_BADGE + id;
            }
            userData.first_name = badge[ "firstName" ].ToString();
            userData.last_name = badge[ "lastName" ].ToString();
            if( badge[ "status" ].ToString() == CYVELIN_ENABLED_OBJECT ) {
                userData.active = true;
            } else {
                userData.active = false;
            }
            newUsers.Add( userData );
            return newUsers;
        }

        /// <summary>
        /// Backslashes are removed from photoContent before Base64 decoding, and malformed content
        /// makes Convert.FromBase64String throw FormatException. The external_id always uses the B_
        /// prefix.
        /// </summary>
        public List<BaseData> MapPicture( JObject badge, Hashtable related = null ) {
            if( badge == null || !badge.HasValues || string.IsNullOrEmpty( badge[ "photoContent" ].ToString() ) ) {
                return null;
            }
            List<BaseData> newPictures = new List<BaseData>();
            PictureData pictureData = new PictureData();

            pictureData.external_id = GetExternalIDPrefix() + CYVELIN_PREFIX_BADGE + badge[ "id" ].ToString();
            string data = badge[ "photoContent" ].ToString().Replace( "\\", "" );
            pictureData.picture = Convert.FromBase64String( data );
            newPictures.Add( pictureData );
            return newPictures;
        }

        /// <summary>
        /// Each terminal becomes a group named "Group " plus terminalId. MapGroupsReaders and
        /// MapGroupsHolidays find the group by that name, so changing the name here breaks those
        /// lookups.
        /// </summary>
        public List<BaseData> MapGroup( JObject terminal, Hashtable related = null ) {
            if( terminal == null || !terminal.HasValues ) {
                return null;
            }
            List<BaseData> newGroups = new List<BaseData>();
            GroupData groupData = new GroupData();

            groupData.name = "Group " + terminal[ "terminalId" ].ToString();
            groupData.external_id = GetExternalIDPrefix() + terminal[ "terminalId" ].ToString();
            newGroups.Add( groupData );
            return newGroups;
        }

        /// <summary>
        /// Builds a start zone and an end zone per terminal; terminal 7, for example, yields "Start
        /// Zone 7" with suffix _S and "End Zone 7" with _E. Only the end zone sets zone_outside and
        /// is_muster_point to false.
        /// </summary>
        public List<BaseData> MapZone( JObject terminal, Hashtable related = null ) {
            if( terminal == null || !terminal.HasValues ) {
                return null;
            }
            List<BaseData> newZones = new List<BaseData>();
            for( int i = 0; i < 2; ++i ) {
                ZoneData zoneData = new ZoneData();
                if( i == 0 ) {
                    zoneData.name = "Start Zone " + terminal["terminalId"].ToString();
                    zoneData.external_id = GetExternalIDPrefix() + terminal["terminalId"].ToString() + CYVELIN_START_ZONE_ID;
                    zoneData.description = "Start zone associated with Door " + terminal["terminalId"].ToString();
                }
                else {
                    zoneData.name = "End Zone " + terminal["terminalId"].ToString();
                    zoneData.external_id = GetExternalIDPrefix() + terminal["terminalId"].ToString() + CYVELIN_END_ZONE_ID;
                    zoneData.description = "End zone associated with Door " + terminal["terminalId"].ToString();
                    zoneData.zone_outside = false;
                    zoneData.is_muster_point = false;
                }
                newZones.Add( zoneData );
            }
            return newZones;
        }

        /// <summary>
        /// The reader's external_data keeps terminalId and external_data_2 keeps timeRangeId.
        /// door_id is looked up in doors by GetExternalIDPrefix() plus terminalId, which is the
        /// external_id MapDoor gives the door.
        /// </summary>
        public List<BaseData> MapReader( JObject terminal, Hashtable related = null ) {
            if( terminal == null || !terminal.HasValues ) {
                return null;
            }
            List<BaseData> newReaders = new List<BaseData>();
            ReaderData readerData = new ReaderData();

            readerData.name = "Reader " + terminal["readerId"].ToString();
            readerData.external_id = GetExternalIDPrefix() + terminal["readerId"].ToString();
            readerData.external_data = terminal["terminalId"].ToString();
            readerData.external_data_2 = terminal[ "timeRangeId" ].ToString();
            readerData.door_id = g_dbConn.GetIDFromField( GetExternalIDPrefix() + readerData.external_data, "doors", "external_id" );
            
            newReaders.Add( readerData );
            return newReaders;
        }

        /// <summary>
        /// The door's external_id is GetExternalIDPrefix() plus terminalId, and its zone ids come
        /// from the matching _S and _E zones. A non-ENABLED status marks the door deleted with the
        /// current UTC time, while ENABLED clears deleted_at.
        /// </summary>
        public List<BaseData> MapDoor( JObject terminal, Hashtable zones = null ) {
            if( terminal == null || !terminal.HasValues ) {
                return null;
            }
            string sErr = "";
            List<BaseData> newDoors = new List<BaseData>();
            DoorData doorData = new DoorData();

            doorData.external_id = GetExternalIDPrefix() + terminal["terminalId"].ToString();
            doorData.name = terminal["readerName"].ToString() + " - " + terminal["terminalId"].ToString();
            doorData.external_data = terminal["readerId"].ToString();
            doorData.external_entry_reader_id = g_dbConn.GetIDFromField( GetExternalIDPrefix() + terminal["readerId"].ToString(), "readers", "external_id" );

            string readerZoneId = doorData.external_id + CYVELIN_START_ZONE_ID;
            string outsideZoneId = doorData.external_id + CYVELIN_END_ZONE_ID;

            
            // Both zone keys must be in the table; otherwise both zones are queried. The hashtable
            // values are unboxed with an int cast.
            if( zones != null && zones.ContainsKey( readerZoneId ) && zones.ContainsKey( outsideZoneId ) ) {
                doorData.zone_1_id = ( int )zones[ readerZoneId ];
                doorData.zone_2_id = ( int )zones[ outsideZoneId ];
            }
            else {   
                // Sorting by name descending puts "Start Zone 7" before "End Zone 7" because S
                // sorts after E, so row 0 is the start zone and row 1 the end zone. Fewer than two
                // rows leaves the zone ids at DoorData's defaults.
                string getZonesSQL =
                   "SELECT id, name FROM zones WHERE external_id IN ('" + readerZoneId.Replace( "'", "''" ) + "', '" + outsideZoneId.Replace( "'", "''" ) + "') ORDER BY name DESC";
                DataRowCollection getZonesRows = g_dbConn.GetDataRowsBySQL( getZonesSQL, null, null, ref sErr );
                if( getZonesRows != null &&  getZonesRows.Count > 1 ) {
                    DataRow rzRow = getZonesRows[ 0 ];
                    DataRow ozRow = getZonesRows[ 1 ];
                    doorData.zone_1_id = modGeneral.NullToInteger( rzRow[ "id" ], INVALID_ID );
                    doorData.zone_2_id = modGeneral.NullToInteger( ozRow[ "id" ], INVALID_ID );
                    doorData.zone_start_name = modGeneral.NullToString( rzRow[ "name" ], "" );
                    doorData.zone_end_name = modGeneral.NullToString( ozRow[ "name" ], "" );
                }
            }
            
            if( terminal[ "status" ].ToString() != CYVELIN_ENABLED_OBJECT ) {
                doorData.deleted_at = DateTime.Now.ToUniversalTime().ToString( ISO_8601_FORMAT );
            }
            else {
                doorData.deleted_at = null;
            }

            newDoors.Add( doorData );
            return newDoors;
        }

        /// <summary>
        /// Maps a time range to a timezone whose external_data is the range id. When holidayStart1
        /// is set it adds a second holiday timezone whose external_data is "H_" plus the id; range
        /// 12, for example, gives "12" and "H_12".
        /// </summary>
        public List<BaseData> MapTimezone( JObject timeRange, Hashtable related = null ) {
            if( timeRange == null || !timeRange.HasValues ) {
                return null;
            }
            List<BaseData> timezones = new List<BaseData>();

            TimezoneData tzData = new TimezoneData();
            if( timeRange.ContainsKey( "description" ) ) {
                tzData.name = timeRange[ "description" ].ToString();
            } else {
                tzData.name = timeRange[ "descritpion" ].ToString();
            }

            tzData.external_data = timeRange[ "id" ].ToString();
            tzData.external_id = GetExternalIDPrefix() + tzData.external_data;
            timezones.Add( tzData );

            
            if( !string.IsNullOrEmpty( timeRange[ "holidayStart1" ].ToString() ) ) {
                //Seperate timezone for 'holiday only' timeRanges
                TimezoneData tzHolData = new TimezoneData();
                tzHolData.name = tzData.name + " - Holidays";
                tzHolData.external_data = "H_" + timeRange[ "id" ].ToString();
                tzHolData.external_id = GetExternalIDPrefix() + tzHolData.external_data;

                timezones.Add( tzHolData );
            }

            return timezones;
        }

        /// <summary>
        /// Turns each day's first and second time slots into intervals. Within one slot, days with
        /// identical start and end times share one interval with several day flags set. The list is
        /// cleared after each slot, so slot 1 and slot 2 never share an interval. A slot's holiday
        /// times become a separate interval tied to the H_ timezone.
        /// </summary>
        public List<BaseData> MapTimezoneInterval( JObject timeRange, Hashtable related = null ) {
            if( timeRange == null || !timeRange.HasValues ) {
                return null;
            }
            List<BaseData> allTzis = new List<BaseData>();
            List<TimezoneIntervalData> newTzis = new List<TimezoneIntervalData>();
            List<string> days = new List<string>() { "monday", "tuesday", "wednesday", "thursday", "friday", "saturday", "sunday" };
            int id = 0;

            // Looked up by external_data, which MapTimezone sets to the bare range id, so the
            // timezones must already be stored.
            int timezoneId = g_dbConn.GetIDFromField( timeRange[ "id" ].ToString(), "timezones", "external_data" );
            for( int i = 1; i < 3; ++i ) {
                foreach (string day in days) {
                    string dayStart = day + "Start" + i.ToString();
                    string dayEnd = day + "End" + i.ToString();
                    if( timeRange.ContainsKey( dayStart ) && timeRange.ContainsKey( dayEnd ) ) {
                        string startTime = timeRange[ dayStart ].ToString();
                        string endTime = timeRange[ dayEnd ].ToString();

                        if( !string.IsNullOrEmpty( startTime ) && !string.IsNullOrEmpty( endTime ) ) {
                            var start = DateTime.Parse( timeRange[ dayStart ].ToString() );
                            var end = DateTime.Parse( timeRange[ dayEnd ].ToString() );

                            // Monday and Tuesday both at 08:00-17:00 in slot 1 of range 12 give
                            // one interval ending T_12_1_1, with monday and tuesday set to true.
                            // FindIndex returns -1 when no match exists, which equals INVALID_ID.
                            var tziIndex = newTzis.FindIndex( tzi => tzi.start_time == start && tzi.end_time == end );
                            if( tziIndex != INVALID_ID ) {
                                var curtzi = newTzis[ tziIndex ];
                                // The copy is written back after SetDayForTzi, so the day flag
                                // persists whether TimezoneIntervalData is a class or a struct.
                                SetDayForTzi( ref curtzi, day );
                                newTzis[ tziIndex ] = curtzi;
                            }
                            else {
                                // id is not reset between slots. If slot 1 creates two intervals,
                                // the first new interval in slot 2 gets the suffix _2_3.
                                id += 1;
                                TimezoneIntervalData tziData = new TimezoneIntervalData();
                                tziData.start_time = DateTime.Parse( timeRange[ dayStart ].ToString() );
                                tziData.end_time = DateTime.Parse( timeRange[ dayEnd ].ToString() );
                                tziData.external_id = GetExternalIDPrefix() + "T_" + timeRange[ "id" ].ToString() + "_" + i.ToString() + "_" + id.ToString();
                                tziData.timezone_id = timezoneId;
                                SetDayForTzi( ref tziData, day );
                                newTzis.Add( tziData );
                            }
                        }
                    }
                }

                //Check holidays in each timerange
                string holStart = timeRange[ "holidayStart" + i.ToString() ].ToString();
                string holEnd = timeRange[ "holidayEnd" + i.ToString() ].ToString();
                if( !string.IsNullOrEmpty( holStart ) && !string.IsNullOrEmpty( holEnd ) ) {
                    TimezoneIntervalData holData = new TimezoneIntervalData();
                    holData.start_time = DateTime.Parse( timeRange["holidayStart" + i.ToString()].ToString() );
                    holData.end_time = DateTime.Parse( timeRange["holidayEnd" + i.ToString()].ToString() );
                    holData.external_data = "holiday";
                    // Each slot has at most one holiday interval, ending in _H, such as T_12_1_H.
                    // Its timezone is the one MapTimezone stored with external_data "H_" plus the
                    // range id.
                    holData.external_id = GetExternalIDPrefix() + "T_" + timeRange[ "id" ].ToString() + "_" + i.ToString() + "_H";
                    holData.timezone_id = g_dbConn.GetIDFromField( "H_" + timeRange[ "id" ].ToString(), "timezones", "external_data" );
                    newTzis.Add( holData );
                }

                if( newTzis.Count > 0 ) {
                    allTzis.AddRange( newTzis );
                    newTzis.Clear();
                }
            }
            return allTzis;
        }

        /// <summary>
        /// Sets the flag named by the lowercase day string; any other string changes nothing.
        /// </summary>
        private void SetDayForTzi( ref TimezoneIntervalData timezoneIntervalData, string day ) {
            switch( day ) {
                case "monday": 
                    timezoneIntervalData.monday = true;
                    break;

                case "tuesday":
                    timezoneIntervalData.tuesday = true;
                    break;

                case "wednesday":
                    timezoneIntervalData.wednesday = true;
                    break;

                case "thursday":
                    timezoneIntervalData.thursday = true;
                    break;

                case "friday":
                    timezoneIntervalData.friday = true;
                    break;

                case "saturday":
                    timezoneIntervalData.saturday = true;
                    break;

                case "sunday":
                    timezoneIntervalData.sunday = true;
                    break;
            }
        }

        /// <summary>
        /// Emits one group link per entry in the object's terminals array. Badge 42 on terminals 7
        /// and 9, for example, gives external_ids "7_B_42" and "9_B_42" with external_data "B_42".
        /// group_id comes from the group stored under GetExternalIDPrefix() plus terminalId.
        /// </summary>
        public List<BaseData> MapGroupsUsers( JObject badge, Hashtable related = null ) {
            if( badge == null || !badge.HasValues ) {
                return null;
            }
            List<BaseData> newGroupsUsers = new List<BaseData>();
            string badgeIdentifier = "";
            if( ( ( JObject )badge ).ContainsKey( "barcodeId" ) ) {
                badgeIdentifier = CYVELIN_PREFIX_PERMIT + badge[ "id" ].ToString();
            }
            else {
                badgeIdentifier = CYVELIN_PREFIX_BADGE + badge[ "id" ].ToString();
            }

            foreach( JObject terminal in (JArray)badge[ "terminals" ] ) {
                GroupUserData groupUserData = new GroupUserData();
                string terminalId = terminal[ "terminalId" ].ToString();
                groupUserData.external_id = terminalId + "_" + badgeIdentifier;
                groupUserData.external_data = badgeIdentifier;
                // The related table is checked with the identifier without GetExternalIDPrefix(),
                // and its value is unboxed with an int cast. The fallback query adds the prefix.
                if( related == null || !related.ContainsKey( badgeIdentifier ) ) {
                    groupUserData.user_id = g_dbConn.GetIDFromField( GetExternalIDPrefix() + badgeIdentifier, "users", "external_id" );
                }
                else {
                    groupUserData.user_id = (int)related[ badgeIdentifier ];
                }
                groupUserData.group_id = g_dbConn.GetIDFromField( GetExternalIDPrefix() + terminalId, "groups", "external_id" );

                newGroupsUsers.Add( groupUserData );
            }
            return newGroupsUsers;
        }

        /// <summary>
        /// Links the terminal's group, reader and timezone, all found by database lookup, so
        /// groups, readers and timezones must be stored first. The external_id is built from the
        /// three database ids; group 3, reader 5 and timezone 9, for example, give the prefix plus
        /// "3_5_9".
        /// </summary>
        public List<BaseData> MapGroupsReaders( JObject terminal, Hashtable related = null ) {
            List<BaseData> newGroupsReaders = new List<BaseData>();
            if( terminal == null || !terminal.HasValues ) {
                return null;
            }

            GroupReaderData groupReaderData = new GroupReaderData();
            string groupName = "Group " + terminal[ "terminalId" ].ToString();

            groupReaderData.reader_id = g_dbConn.GetIDFromField( GetExternalIDPrefix() + terminal[ "readerId" ].ToString(), "readers", "external_id" );
            groupReaderData.timezone_id = g_dbConn.GetIDFromField( GetExternalIDPrefix() + terminal[ "timeRangeId" ].ToString(), "timezones", "external_id" );
            groupReaderData.group_id = g_dbConn.GetIDFromField( groupName, "groups", "name" );
            groupReaderData.external_id = GetExternalIDPrefix() + groupReaderData.group_id.ToString() + "_" + groupReaderData.reader_id.ToString() + "_" + groupReaderData.timezone_id.ToString();
            
            newGroupsReaders.Add( groupReaderData );
            return newGroupsReaders;
        }

        /// <summary>
        /// Links the terminal's group to one holiday id through the terminal's H_ holiday timezone.
        /// The external_id combines the group, holiday and timezone ids in the same way as
        /// MapGroupsReaders.
        /// </summary>
        public List<BaseData> MapGroupsHolidays( JObject terminal, int holidayId ) {
            List<BaseData> newGroupsHolidays = new List<BaseData>();
            if( terminal == null || !terminal.HasValues ) {
                return null;
            }

            GroupHolidayData groupHolidayData = new GroupHolidayData();
            string groupName = "Group " + terminal["terminalId"].ToString();

            groupHolidayData.timezone_id = g_dbConn.GetIDFromField( GetExternalIDPrefix() + "H_" + terminal[ "timeRangeId" ].ToString(), "timezones", "external_id" );
            groupHolidayData.group_id = g_dbConn.GetIDFromField( groupName, "groups", "name" );
            groupHolidayData.holiday_id = holidayId;
            groupHolidayData.external_id = GetExternalIDPrefix() + groupHolidayData.group_id.ToString() + "_" + groupHolidayData.holiday_id.ToString() + "_" + groupHolidayData.timezone_id.ToString();

            newGroupsHolidays.Add( groupHolidayData );
            return newGroupsHolidays;
        }

        /// <summary>
        /// Turns each calendar day into a yearly holiday that ends one day after it starts. Names
        /// combine description and calendarId, such as "New Year_4", and external_data holds "4",
        /// which UpdateGroupsData matches against a terminal's calendarId. Two days with the same
        /// description in one calendar get the same external_id.
        /// </summary>
        public List<BaseData> MapHolidays( JObject calendar, Hashtable related = null ) {
            List<BaseData> newHolidays = new List<BaseData>();
            if( calendar == null || !calendar.HasValues ) {
                return null;
            }
            JArray calendarDays = ( JArray )calendar[ "calendarDays" ];
            int syncId = int.Parse( calendar[ "calendarId" ].ToString() );

            foreach( JObject calendarDay in calendarDays ) {
                HolidayData holidayData = new HolidayData();

                string description = calendarDay[ "description" ].ToString();
                holidayData.name = description + "_" + syncId.ToString();
                holidayData.external_id = GetExternalIDPrefix() + holidayData.name;
                holidayData.external_data = syncId.ToString();
                holidayData.description = description;
                holidayData.repeat_yearly = true;

                DateTimeOffset startDTO = DateTimeOffset.FromUnixTimeMilliseconds( long.Parse( calendarDay[ "calendarDate" ].ToString() ) );
                holidayData.start_date = startDTO.DateTime.ToLocalTime();
                holidayData.end_date = startDTO.DateTime.ToLocalTime().AddDays( 1 );

                newHolidays.Add( holidayData );
            }
            return newHolidays;
        }

        #endregion

        #region Events

        /// <summary>
        /// Starts the OWIN host at uriString with HttpStartup. An inner HttpListenerException with
        /// code 183 is logged as an existing server and counted as success, and any other listener
        /// error returns false with sErr unchanged. Other failures dispose any host, clear the
        /// field and put both exception messages into sErr.
        /// </summary>
        private bool RunEventServer( string uriString, ref string sErr ) {
            bool ret = false;
            try {
                eventServer = WebApp.Start<HttpStartup>( uriString );
                ret = true;
            }
            catch( Exception e ) {
                if( e.InnerException is System.Net.HttpListenerException ) {
                    var innerE = (System.Net.HttpListenerException)e.InnerException;
                    //Error already running
                    if( innerE.ErrorCode == 183 ) {
                        RaiseLoggedEvent( "Event server already running at " + uriString, LOG_TYPE.WARNING );
                        ret = true;
                    }

                } else {
                    ret = false;
                    eventServer?.Dispose();
                    eventServer = null;
                    sErr = e.Message + " " + e.InnerException?.Message;
                }
            }
            return ret;
        }

        public bool StartEventServer( ref string sErr ) {
            int portNumber;
            if( !int.TryParse( m_sEventServerPort, out portNumber ) ) {
                sErr = "Please enter a valid port number";
                return false;
            }
            string uriString = "";
            try {
                UriBuilder uriBuilder = new UriBuilder( "http", m_sEventServerIP, portNumber );
                uriString = uriBuilder.Uri.AbsoluteUri;
            } catch( Exception ) {
                sErr = "Error when creating URI string. Please enter IP address in form \"localhost\" or 127.0.0.1";
                return false;
            }

            RaiseLoggedEvent( "Attempting to start CYVELIN Event Server at " + uriString, LOG_TYPE.WARNING );
            return RunEventServer( uriString, ref sErr );
        }

        /// <summary>
        /// Refreshes one permit or badge from its detail call. The user and badge are raised again,
        /// the badge picture is updated or removed, and group links that are no longer returned are
        /// removed before the current ones are raised. A null detail result is logged as critical
        /// and returns false, and an sErr of "NOT FOUND" selects the not-found message.
        /// </summary>
        public bool UpdateEventBadge( int badgeId, bool isPermit, ref string sErr ) {
            JObject issuanceBadge;

            JArray newJBadge = new JArray();
            List<BaseData> newUsers = new List<BaseData>();
            List<BaseData> newBadges = new List<BaseData>();
            List<BaseData> newPictures = new List<BaseData>();
            List<BaseData> newGroupUser = new List<BaseData>();
            List<BaseData> removedGrousUsers = new List<BaseData>();

            string externalId;

            string eventLogString = "Event received for ";
            if( isPermit ) {
                eventLogString += "permit with ID " + badgeId.ToString();
            }
            else {
                eventLogString += "badge with ID " + badgeId.ToString();
            }
            RaiseLoggedEvent( eventLogString, LOG_TYPE.WARNING );

            if( isPermit ) {
                issuanceBadge = api.GetPermitDetails( badgeId, ref sErr );
                externalId = GetExternalIDPrefix() + CYVELIN_PREFIX_PERMIT + badgeId.ToString();
            }
            else {
                issuanceBadge = api.GetBadgeDetails( badgeId, ref sErr );
                externalId = GetExternalIDPrefix() + CYVELIN_PREFIX_BADGE + badgeId.ToString();
            }

            if( issuanceBadge != null ) {
                newJBadge.Add( issuanceBadge );
            }
            else {
                if( sErr == "NOT FOUND" ) {
                    if( isPermit ) {
                        RaiseLoggedEvent( "No permit found with ID " + badgeId.ToString(), LOG_TYPE.CRITICAL );
                    }
                    else {
                        RaiseLoggedEvent( "No badge found with ID " + badgeId.ToString(), LOG_TYPE.CRITICAL );
                    }
                }
                else {
                    RaiseLoggedEvent( "Error in api call: " + sErr, LOG_TYPE.CRITICAL );

                }

                return false;
            }

            //Update users and badges
            newUsers.AddRange( MapData( newJBadge, MapUser ) );
            if( newUsers.Count > 0 ) {
                RaiseUsersUpdated( newUsers );
            }
            // No related table is passed, so MapBadge takes user_id from GetIDFromField on users.
            newBadges.AddRange( MapData( newJBadge, MapBadge ) );
            if( newBadges.Count > 0 ) {
                RaiseBadgesUpdated( newBadges );
            }

            DataRowCollection rows = null;
            List<BaseData> removed = new List<BaseData>();
            string sql;
            // Only badges have pictures. When there is no photoContent, a PictureData carrying
            // just the badge's external_id is raised as removed; this id has the same form as the
            // B_ external_id that MapPicture builds.
            if( !isPermit ) {
                newPictures.AddRange( MapData( newJBadge, MapPicture ) );
                if( newPictures.Count > 0 ) {
                    RaisePicturesUpdated( newPictures );
                } else {
                    PictureData foo = new PictureData();
                    foo.external_id = externalId;
                    removed.Add( foo );
                    RaisePicturesRemoved( removed );
                }
            }
            #region 
            //Update access and remove old records
            newGroupUser.AddRange( MapData( newJBadge, MapGroupsUsers) );
            rows = null;
            // Selects stored links for this record that are missing from the fresh mapping. With
            // current ids A and B the query ends in AND external_id NOT IN ('A','B'); with none
            // mapped, every stored link whose external_data matches is selected. Single quotes are
            // doubled inside each literal.
            sql = "SELECT external_id FROM groups_users WHERE external_data = '" +
                externalId.Replace( "'", "''" ) + "'";
            List<string> externalIds = newGroupUser.OfType<BaseData>().Select( obj => obj.external_id ).ToList();
            if( externalIds.Count > 0 ) {
                sql += " AND external_id NOT IN (";
                foreach( string extId in externalIds ) {
                    sql += "'" + extId.Replace( "'", "''" ) + "',";
                }
                sql = sql.TrimEnd( ',' ) + ")";
            }
            rows = g_dbConn.GetDataRowsBySQL( sql, null, null, ref sErr );
            if( rows != null )
                if( rows.Count > 0 ) {
                    foreach( DataRow row in rows ) {

                        GroupUserData foo = new GroupUserData();
                        foo.external_id = modGeneral.NullToString( row[ "external_id" ], "" );

                        removedGrousUsers.Add( foo );
                    }
                    if( removedGrousUsers.Count > 0 ) {
                        RaiseGroupsUsersRemoved( removedGrousUsers );
                    }
                }
            #endregion

            // Raised even when the list is empty, and only after the stale links have been
            // removed.
            RaiseGroupsUsersUpdated( newGroupUser );
            return true;
        }
        #endregion

    }
}
