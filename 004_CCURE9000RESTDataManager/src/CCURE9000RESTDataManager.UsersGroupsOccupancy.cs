/*
 * Pulls personnel, occupancy, clearance and other object data from a paged REST API through
 * ApiGenerator, maps each JSON item into BaseData records, and hands them to the Raise… events one
 * page at a time. Incremental runs filter on LastModifiedTime against a per-table mark kept in
 * m_dlastModifiedTimes, which is also copied into m_htSettings and reported through
 * RaiseTableStateChangedFromDataManager. Full runs also keep every mapped record so
 * GetDeletedRecords can find rows that are no longer present. UpdateGeneric is the shared paging
 * loop behind UpdateGroups, and its filter comes from BuildGenericWhereClause. The other methods
 * adjust user profiles in the local database with SQL, cache credential format lengths, and map
 * journal messages into badge activities.
 */
namespace CCURE9000RESTDataManager
{
    using global::CCURE9000RESTDataManager.Api;
    using DataManagerBase;
    using Newtonsoft.Json.Linq;
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Common;
    using System.Linq;
    using System.Xml.Serialization;
    using Ralvaria.Models;
    using Ralvaria.Utilities;
    using static Ralvaria.Utilities.Logging;

    public partial class CCURE9000RESTDataManager : cBaseDataManager
    {
        /// <summary>
        /// Returns true only if every page loads, or if the count reports zero pages. Returns false
        /// when occupancy pulling is off, the session cannot start, the count fails, a page returns
        /// null, or an exception is caught. On success the newest access time seen becomes the next
        /// run's starting point.
        /// </summary>
        public override bool UpdateOccupancy(object sender)
        {

            if (m_bPullOccupancy == false)
            {
                RaiseLoggedEvent("Not pulling occupancy, change in sync options.", LOG_TYPE.VERBOSE);
                return false;
            }

            RaiseLoggedEvent("Starting Occupancy Sync. " + DateTime.Now.ToLongTimeString(), LOG_TYPE.ACTIONS);

            string sErr = "";
            // A session is needed before any API call; on failure sErr carries the reason and it
            // is logged before returning.
            bool bRet = BeginSession(ref sErr);
            if (bRet == false)
            {
                RaiseLoggedEvent("Unable to connect to CCURE due to error: " + sErr, LOG_TYPE.ERROR);
                return bRet;
            }

            // Reset so that only a loaded page, or a zero page count, can mark the run as
            // successful.
            bRet = false;
            List<BaseData> users_zones = new List<BaseData>();
            List<BaseData> lstDBData = new List<BaseData>();

            //Default to just one day
            DateTime dSince = DateTime.UtcNow.AddDays(-1);
            // Holds the largest current_zone_timestamp seen; it stays MinValue when no records
            // map, and that value is then saved as the mark.
            DateTime dLatestAccess = DateTime.MinValue;

            // Picks the window start. With m_iHoursForJournal = 4 it is now minus 4 hours, and any
            // stored mark is ignored. Otherwise the stored mark is used minus a 10 second overlap,
            // so 12:00:00 becomes 11:59:50. With no stored key, the one-day default stays.
            if (m_iHoursForJournal > 0)
            {
                dSince = DateTime.UtcNow.AddHours(-m_iHoursForJournal);        //Ex: 4 hours in the past;
            }
            else
            {
                //Default case should use last occupancy sync time
                if (m_htSettings.ContainsKey("last_occupancy_sync"))
                {
                    // This parse runs before the try block, so a stored value that cannot be
                    // parsed throws out of UpdateOccupancy.
                    DateTime dLastOccupancy = DateTime.Parse(m_htSettings["last_occupancy_sync"].ToString());
                    // A stored MinValue (left by a successful run that found no records) falls
                    // back to the last day instead of scanning from year 1.
                    if (dLastOccupancy > DateTime.MinValue)
                        dSince = dLastOccupancy.AddSeconds(-10);
                    else
                        dSince = DateTime.UtcNow.AddDays(-1);
                }
            }

            try
            {
                string filter = "AreaAccessTime is not null AND AreaAccessTime >= '" + dSince.ToString(ISO_8601_FORMAT) + "'";
                // A count of -1 skips the loop and leaves bRet false; a count of 0 counts as
                // success.
                int pages = ApiGenerator.ObjectTypePageCounter("Personnel", filter, null, ref sErr);

                int page = 1;
                if (pages == 0)
                    bRet = true;
                while (page <= pages)
                {
                    // Only the area, access time and object ID are requested, which is all
                    // MapUserLastZone reads here.
                    JArray accessItems = ApiGenerator.ObjectCollector("Personnel", page, ref sErr, false, filter, new List<string> { "AreaID", "AreaAccessTime", "ObjectID" });
                    if (accessItems != null)
                    {
                        // The page advances only after a successful fetch; a null page stops the
                        // loop and fails the run.
                        page++;
                        bRet = true;
                        foreach (JObject item in accessItems)
                        {
                            // Items that MapUserLastZone rejects (null) are neither raised nor
                            // allowed to move the mark.
                            UserLastZoneData lastdata = MapUserLastZone(item);
                            if (lastdata != null)
                            {
                                if (lastdata.current_zone_timestamp > dLatestAccess)
                                    dLatestAccess = (DateTime)lastdata.current_zone_timestamp;
                                users_zones.Add(lastdata);
                            }
                        }
                        // Raises once per page and then clears the list, so each event carries
                        // only that page's records.
                        if (users_zones.Count > 0)
                        {
                            RaiseUsersLastZoneUpdated(users_zones);
                            lstDBData.AddRange(users_zones);
                            users_zones.Clear();
                        }
                    }
                    else
                    {
                        bRet = false;
                        break;
                    }

                }

                if (bRet)
                {
                    RaiseLoggedEvent("Occupancy Sync Success.", LOG_TYPE.ACTIONS);
                    // Stored with the default local string form, which the DateTime.Parse above
                    // reads back on the next run.
                    RaiseTableStateChangedFromDataManager("last_occupancy_sync", dLatestAccess.ToString());
                    m_htSettings["last_occupancy_sync"] = dLatestAccess.ToString();
                }
                else
                {
                    RaiseLoggedEvent("Occupancy Sync Failure: " + sErr, LOG_TYPE.ERROR);
                }

            }
            catch (Exception e)
            {
                // The exception text goes first, followed by any error text the API calls already
                // wrote into sErr.
                sErr = "Occupancy Sync failure due to error: " + modGeneral.GetExceptionText(e) + "\n" + sErr;
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR);
            }

            return bRet;
        }

        /// <summary>
        /// Pulls Personnel records page by page and raises each page through RaiseUsersUpdated. In
        /// a partial run only records changed after users_last_modified are fetched. The mark
        /// advances only if every page loads and a newer LastModifiedTime was seen. Removals are
        /// raised only after a full run that succeeds.
        /// </summary>
        private bool UpdateUsers(bool bPartial, List<string> lstVisitorCompanies, ref string sErr)
        {
            List<BaseData> lstMainData = new List<BaseData>();
            List<BaseData> lstDBData = new List<BaseData>();
            bool bRet = true;
            bool bUpdateLMD = false;
            int pages;
            int page = 1;
            double progress;
            // Read without the ContainsKey check that UpdateGeneric uses, so this expects
            // users_last_modified to be present already.
            DateTime dLastModifiedDate = m_dlastModifiedTimes["users_last_modified"];

            string lastModifiedString = "";
            string filterString = "";
            // With m_bIgnoreDisabled set, disabled personnel are excluded in both full and partial
            // runs.
            if (m_bIgnoreDisabled == true)
                filterString = "Disabled = 0";

            if (bPartial == true)
            {
                // Unlike the generic path, this uses a strict ">" so records equal to the mark are
                // not fetched again. The mark is written in ISO 8601 form.
                lastModifiedString = "LastModifiedTime > '" + dLastModifiedDate.ToString(ISO_8601_FORMAT) + "'";
                // Combines the conditions, for example "Disabled = 0 AND LastModifiedTime > '…'",
                // or uses the time condition alone when no disabled filter is set.
                filterString = filterString == "" ? lastModifiedString : filterString + " AND " + lastModifiedString;
                pages = ApiGenerator.ObjectTypePageCounter("Personnel", filterString, dLastModifiedDate.ToString(ISO_8601_FORMAT), ref sErr);
            }
            else
            {
                pages = ApiGenerator.ObjectTypePageCounter("Personnel", filterString, null, ref sErr);
            }
            // -1 signals a failed count; the loop below then does not run, because -1 is less than
            // 1.
            if (pages == -1)
                bRet = false;
            while (page <= pages)
            {
                JArray users = null;
                if (bPartial == true)
                    users = ApiGenerator.ObjectCollector("Personnel", page, ref sErr, false, filterString, m_lUserDisplayProperties);
                else
                    users = ApiGenerator.ObjectCollector("Personnel", page, ref sErr, false, filterString, m_lUserDisplayProperties);
                if (users != null)
                {
                    foreach (JObject item in users)
                    {
                        // MapUser appends zero or more records to lstDBData and may write errors
                        // into sErr.
                        MapUser(item, ref lstDBData, lstVisitorCompanies, ref sErr);

                        // Only values that Json.NET parsed as dates are used. A failed TryParse
                        // yields DateTime.MinValue, which never beats the mark.
                        if (item.ContainsKey("LastModifiedTime") && item["LastModifiedTime"] != null && item["LastModifiedTime"].Type == JTokenType.Date)
                        {
                            DateTime dLastMod = new DateTime();
                            DateTime.TryParse(modGeneral.NullToString(item["LastModifiedTime"], ""), out dLastMod);
                            if (dLastMod > dLastModifiedDate)
                            {
                                bUpdateLMD = true;
                                dLastModifiedDate = dLastMod;
                            }
                        }
                    }
                    //Update batch of users
                    if (lstDBData.Count > 0)
                        RaiseUsersUpdated(lstDBData);                 
                    // lstMainData keeps every page's records so that the full-run deletion check
                    // can compare against the complete set.
                    lstMainData.AddRange(lstDBData);
                    lstDBData.Clear();
                    // For example, page 3 of 8 gives 37.5, which is logged as 37%.
                    progress = ((double)page / (double)pages) * 100.00;
                    RaiseLoggedEvent("User Sync Progress: " + ((int)progress).ToString() + "%", LOG_TYPE.VERBOSE);
                    page++;
                }
                else
                {
                    bRet = false;
                    break;
                }
            }

            if (bRet & bUpdateLMD)
            {
                // The new mark is written to the in-memory table, reported to listeners, and
                // copied into the settings table, so the next partial run starts from it.
                m_dlastModifiedTimes["users_last_modified"] = dLastModifiedDate;
                RaiseTableStateChangedFromDataManager("users_last_modified", m_dlastModifiedTimes["users_last_modified"]);
                m_htSettings["users_last_modified"] = m_dlastModifiedTimes["users_last_modified"];
            }

            if (bRet && bPartial == false)
            {
                // A partial run's list holds only changed records, so this comparison against the
                // stored users is limited to full runs.
                List<BaseData> lstToRemove = GetDeletedRecords("users", lstMainData);
                if (lstToRemove != null && lstToRemove.Count > 0)
                {
                    RaiseUsersRemoved(lstToRemove);
                }
            }

            return bRet;
        }

        /// <summary>
        /// Looks up a credential-type user-defined field named m_sAdditionalUDF. If one exists, its
        /// property name is added to the badge display properties so later badge queries return it.
        /// Returns without changes when the session fails (sErr holds the reason) or when no
        /// definition matches.
        /// </summary>
        private void AddBadgeUDF(ref string sErr)
        {
            if (!BeginSession(ref sErr))
                return;

            // For m_sAdditionalUDF = "Dept" this yields "UDF__Dept_", the same text
            // BuildGenericWhereClause checks before calling here.
            string UDFstring = "UDF__" + m_sAdditionalUDF + "_";

            string CredNameFilter = "UdfSupportedTypeID = " + CREDENTIAL_UDF_ID.ToString() + " AND Name = '" + m_sAdditionalUDF + "'";

            // Requested without a page number; any non-empty result counts as a match.
            JArray udfs = ApiGenerator.ObjectCollector("SoftwareHouse.CrossFire.Common.Objects.UdfFieldDef", null, ref sErr, false, CredNameFilter, m_lUDFDisplayProperties);

            if (udfs != null && udfs.Count > 0)
                m_lBadgeDisplayProperties.Add(UDFstring);
        }

        /// <summary>
        /// Acts only when both a clearance group name and a default clearance profile ID are
        /// configured; otherwise it returns true and changes nothing. It first gives group members
        /// the clearance profile, then moves users who hold that profile but are outside the group
        /// back to m_iDefaultUserProfileID. Returns false only when an exception is caught.
        /// </summary>
        bool UpdateClearanceUserProfiles(ref string sErr)
        {
            try
            {
                //Mark all users per clearance group for default clearance
                if ((String.IsNullOrEmpty(m_sClearanceGroup) == false) & (m_iDefaultClearanceProfileID != -1))
                {
                    RaiseLoggedEvent("Updating Default Clearances Profiles", LOG_TYPE.ACTIONS);
                    // Selects live users in the named group, where the user, the membership and
                    // the group all have no deleted_at and have an external_id. Single quotes in
                    // the name are doubled, so O'Brien becomes O''Brien.
                    string strIDsQuery = "select distinct users.id From users inner join groups_users gu on gu.user_id = users.id " +
                     "inner join groups g on g.id = gu.group_id where g.name='" + m_sClearanceGroup.Replace("'", "''") + "' and gu.deleted_at IS NULL AND users.deleted_at IS NULL" +
                     " and g.deleted_at IS NULL AND users.external_id is not null AND gu.external_id IS NOT NULL AND g.external_id IS NOT NULL";

                    // Limits the selection to users whose external_id starts with this manager's
                    // prefix.
                    if (!String.IsNullOrEmpty(GetExternalIDPrefix()))
                        strIDsQuery += " AND users.external_id LIKE '" + GetExternalIDPrefix().Replace("'", "''") + "%'";

                    // If no table comes back, the Rows access below throws and the catch returns
                    // false.
                    DataTable dtIDs = g_dbConn.GetDataTableBySQL(strIDsQuery, null, null, ref sErr);

                    string strUpdateQuery = " WHERE ID IN (";
                    string strIDSComma = "";
                    if (dtIDs.Rows.Count > 0)
                    {
                        int count = 0;
                        // Builds the ID list, for example rows 5, 9 and 12 give "5,9,12" with no
                        // trailing comma.
                        foreach (DataRow dr in dtIDs.Rows)
                        {
                            count++;
                            strIDSComma += modGeneral.NullToString(modGeneral.NullToString(dr["id"], ""));
                            if (count < dtIDs.Rows.Count)
                                strIDSComma += ",";
                        }
                        // Skips users who already have the profile, so the logged count covers
                        // only changed rows, not all members.
                        strUpdateQuery += strIDSComma + ") AND (user_profile_id is null or user_profile_id <> " + m_iDefaultClearanceProfileID.ToString() + ");";
                        string sqlQuery = "UPDATE users set user_profile_id=" + m_iDefaultClearanceProfileID.ToString() + strUpdateQuery;

                        int iUpd = g_dbConn.ExecuteNonQuery(ref sqlQuery, ref sErr);

                        RaiseLoggedEvent("Updated " + iUpd.ToString() + " Clearances Profiles", LOG_TYPE.ACTIONS);
                    }

                    //Remove Default Clearance from users not in clearance group based on last sync and do not touch ones with different clearance options
                    string sqlQueryR = "";
                    // Only users holding exactly the clearance profile are reverted, so users with
                    // any other profile are never touched. When the group has no members, every
                    // holder of the clearance profile is reverted.
                    if (dtIDs.Rows.Count > 0)
                    {
                        //Exclude groups from the above selects
                        sqlQueryR = "UPDATE users set user_profile_id=" + m_iDefaultUserProfileID.ToString() + " WHERE ID NOT IN(" + strIDSComma + ") AND user_profile_id = " + m_iDefaultClearanceProfileID.ToString();
                    }
                    else
                        sqlQueryR = "UPDATE users set user_profile_id=" + m_iDefaultUserProfileID.ToString() + " WHERE user_profile_id = " + m_iDefaultClearanceProfileID.ToString();


                    int iR = g_dbConn.ExecuteNonQuery(ref sqlQueryR, ref sErr);

                    RaiseLoggedEvent("Removed " + iR.ToString() + " Clearances Profiles", LOG_TYPE.ACTIONS);

                }

            }
            catch (Exception e)
            {
                RaiseLoggedEvent("Error during Update Clearance Profiles: " + modGeneral.GetExceptionText(e), LOG_TYPE.ERROR);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns at most one condition, chosen by the first branch that matches in order. For
        /// example, doors with m_sDoorFilter "Lobby" gives Name LIKE '%Lobby%', and a groupId of
        /// "17" gives ClearanceID = 17. The badges branch returns an empty filter and only
        /// registers the extra field. Once that field is present, badges fall through to the later
        /// branches.
        /// </summary>
        string BuildGenericWhereClause(string XPETableName, string groupId, ref string sErr)
        {
            string filterString = "";

            if (XPETableName == "badges" && m_sAdditionalUDF != string.Empty && !m_lBadgeDisplayProperties.Contains("UDF__" + m_sAdditionalUDF + "_"))
            {
                AddBadgeUDF(ref sErr);
            }
            else if (!String.IsNullOrEmpty(m_sDoorFilter) && XPETableName == "doors")
            {
                // The % on both sides matches the text anywhere in Name.
                filterString += "Name LIKE '%" + m_sDoorFilter + "%'";
            }
            else if (!String.IsNullOrEmpty(m_sReaderFilter) && XPETableName == "readers")
            {
                filterString += "Name LIKE '%" + m_sReaderFilter + "%'";
            }
            else if (groupId != null)
            {
                // The ID is placed unquoted, so it is compared as a number.
                filterString += "ClearanceID = " + groupId;
            }
            else if (XPETableName == "pictures")
            {
				// Filter based on an SDK document. Look for settings for query parameter.
				filterString = "ParentClassType = 'SoftwareHouse.NextGen.Common.SecurityObjects.Personnel' AND Primary = 'true'"; 
			}

            return filterString;
        }

        /// <summary>
        /// Builds a cache from credential format ObjectID to CHUIDLength. It returns at once if the
        /// cache already has entries, so an empty result is fetched again on the next call. When
        /// the API returns null, the error is logged and the foreach then throws, so the catch
        /// returns false and replaces sErr.
        /// </summary>
        bool LoadCHUIDFormatsIntoHashtable(ref string sErr)
        {
            bool bRet = true;
            if (m_htChuids != null && m_htChuids.Count > 0)
                return true;

            try
            {
                JArray chuids = ApiGenerator.GetCHUIDFormats(ref sErr);

                if (chuids == null)
                {
                    RaiseLoggedEvent("Failed to pull CHUIDs with error: " + sErr, LOG_TYPE.ERROR);
                }
                if(m_htChuids == null)
                    m_htChuids = new Hashtable();


                foreach (JObject item in chuids)
                {
                    //Need to store by index and pull objectid 
                    m_htChuids[int.Parse(item["ObjectID"].ToString())] = int.Parse(item["CHUIDLength"].ToString());
                }
            }
            catch (Exception e)
            {
                bRet = false;
                sErr = "Exception in load CHUID formats: " + modGeneral.GetExceptionText(e);
            }

            return bRet;

        }

        /// <summary>
        /// Shared paging loop that fetches, maps and raises one table. The first non-null mapper
        /// wins, in this order: mapFunction, then mapFunctionFromSE, then mapFunctionDB, which must
        /// be non-null when the other two are null. A connection and transaction are opened only
        /// when mapFunctionDB is given, so mapFunctionFromSE receives them only if mapFunctionDB is
        /// also passed. When groupId is set, removals and mark updates are left to the caller.
        /// </summary>
        bool UpdateGeneric(string objectTypeName,
                                    string XPETableName,
                                    RaiseUpdated raiseUpdatedFunction,
                                    RaiseRemoved raiseRemovedFunction,
                                    bool bPartial, ref List<BaseData> lstMainData, ref string sErr,
                                    MapDelegate mapFunction = null, //Map function for items without DB connection
                                    MapDelegateDB mapFunctionDB = null, //Map function with DB connection
                                    MapDelegateFromSE mapFunctionFromSE = null, //Map function using Swipe Expiry Dates
                                    List<string> displayProperties = null, string groupId = null)
        {

            List<BaseData> lstDBData = new List<BaseData>();
            bool bRet = true;
            bool bUpdateLMD = false;
            double progress;
            // For XPETableName "doors" this key is "doors_last_modified".
            string lastModString = XPETableName + "_last_modified";
            // With no stored mark, the default DateTime (year 1) is used, so a partial run then
            // fetches every record.
            DateTime dLastModifiedDate = (m_dlastModifiedTimes.ContainsKey(lastModString)) ? m_dlastModifiedTimes[lastModString] : new DateTime();
            int pages;
            int page = 1;
            DbConnection dbCon = null;
            DbTransaction dbTrans = null;
            // Built before the try block; for badges it may call AddBadgeUDF, which opens a
            // session.
            string whereClause = BuildGenericWhereClause(XPETableName, groupId, ref sErr);

            try

            {
                if (bPartial == false)
                {
                    pages = ApiGenerator.ObjectTypePageCounter(objectTypeName, whereClause, null, ref sErr);
                }
                else
                {
                    // Uses >=, so records stamped exactly at the mark are fetched again on every
                    // partial run.
                    string lastModifiedString = "LastModifiedTime >= '" + dLastModifiedDate.ToString(ISO_8601_FORMAT) + "'";
                    whereClause = string.IsNullOrEmpty(whereClause) ? lastModifiedString : whereClause + " AND " + lastModifiedString;
                    pages = ApiGenerator.ObjectTypePageCounter(objectTypeName, whereClause, null, ref sErr);
                }
                if (pages == -1)
                    bRet = false;
                while (page <= pages)
                {
                    // Using transactions for pg
                    if (mapFunctionDB != null)
                    {
                        // One connection is reused for all pages; a new transaction begins only
                        // after the previous one has been committed.
                        if (dbCon == null)
                            dbCon = g_dbConn.CreateDbConnection(ref sErr);
                        if (dbCon.State != ConnectionState.Open)
                            dbCon.Open();
                        if (dbTrans == null)
                            dbTrans = dbCon.BeginTransaction();
                    }
                    JArray items;
                    if (bPartial == false)
                    {
                        // Full runs of these two tables use GetClearanceDoors with the fixed group
                        // item properties, so whereClause (including any ClearanceID condition),
                        // objectTypeName and displayProperties are not passed.
                        if (XPETableName == "groups_readers" || XPETableName == "groups_zones")// dont filter objects for doors and zones
                            items = ApiGenerator.GetClearanceDoors(page, m_lGroupItemsDisplayProperties, ref sErr);
                        else
                            items = ApiGenerator.ObjectCollector(objectTypeName, page, ref sErr, true, whereClause, displayProperties);
                    }
                    else
                    {
                        items = ApiGenerator.ObjectCollector(objectTypeName, page, ref sErr, false, whereClause, displayProperties);
                    }
                    if (items != null)
                    {
                        foreach (JObject item in items)
                        {
                            if (mapFunction != null)
                            {
                                mapFunction(item, ref lstDBData);
                            }
                            else if (mapFunctionFromSE != null)
                            {
                                mapFunctionFromSE(item, ref lstDBData, dbCon, dbTrans, false);
                            }
                            else
                            {
                                mapFunctionDB(item, ref lstDBData, dbCon, dbTrans);
                            }

                            // The mark advances the same way as in UpdateUsers: only date tokens
                            // count, and only a strictly later time replaces it.
                            if (item.ContainsKey("LastModifiedTime") && item["LastModifiedTime"] != null && item["LastModifiedTime"].Type == JTokenType.Date)
                            {
                                DateTime dLastMod = new DateTime();
                                DateTime.TryParse(modGeneral.NullToString(item["LastModifiedTime"],""), out dLastMod);
                                if (dLastMod > dLastModifiedDate)
                                {
                                    bUpdateLMD = true;
                                    dLastModifiedDate = dLastMod;
                                }
                            }
                        }

                        // A page that maps no records leaves its transaction open, and it carries
                        // over into the next page.
                        if (lstDBData.Count > 0)
                        {
                            if (dbTrans != null)
                            {
                                // The mappers' database writes are committed before listeners
                                // receive the batch, and the transaction is cleared so the next
                                // page starts a new one.
                                dbTrans.Commit();
                                dbTrans.Dispose();
                                dbTrans = null;
                            }
                            raiseUpdatedFunction(lstDBData);
                            lstMainData.AddRange(lstDBData);
                            lstDBData.Clear();
                        }

                        // For example, page 1 of 4 logs 25%; group runs also log the group ID.
                        progress = ((double)page / (double)pages) * 100.00;
                        if(groupId == null)
                            RaiseLoggedEvent(XPETableName.ToUpper() + " Sync Progress: " + ((int)progress).ToString() + "%", LOG_TYPE.VERBOSE);
                        else
                            RaiseLoggedEvent(XPETableName.ToUpper() + " Sync Progress for Group " + groupId + ": " + ((int)progress).ToString() + "%", LOG_TYPE.VERBOSE);
                        page++;
                    }
                    else
                    {
                        bRet = false;
                        break;
                    }
                }
                //Do not raise removes for partial syncs or when pulling individual clearance related tables
                if (bRet && !bPartial && groupId == null)
                {
                    // Compares stored rows of the table against every record collected in
                    // lstMainData, including records the caller passed in.
                    List<BaseData> lstToRemove = GetDeletedRecords(XPETableName, lstMainData);
                    if (lstToRemove != null && lstToRemove.Count > 0)
                    {
                        raiseRemovedFunction(lstToRemove);
                    }
                }
                //Do not update LMD times when pulling individual clearance related tables
                if (bRet && bUpdateLMD && groupId == null)
                {
                    // The mark goes to memory, settings and listeners, in the order the settings
                    // table is read back.
                    m_dlastModifiedTimes[lastModString] = dLastModifiedDate;
                    m_htSettings[lastModString] = m_dlastModifiedTimes[lastModString];
                    RaiseTableStateChangedFromDataManager(lastModString, m_dlastModifiedTimes[lastModString]);
                }

            }
            catch (Exception e)
            {
                // Only the open page's work is undone; earlier pages were already committed.
                if (dbTrans != null)
                    dbTrans.Rollback();

                bRet = false;
                sErr = "Exception in update table " +  XPETableName + ": " + modGeneral.GetExceptionText(e);
            }
            finally
            {
                // Always releases the transaction and connection, whether the loop finished, broke
                // on a null page, or threw.
                if (dbTrans != null)
                    dbTrans.Dispose();
                dbTrans = null;

                if (dbCon != null)
                {
                    if (dbCon.State != ConnectionState.Closed)
                        dbCon.Close();
                    dbCon.Dispose();
                    dbCon = null;
                }
            }


            return bRet;
        }

        /// <summary>
        /// Syncs group-to-user, group-to-reader and group-to-zone links. The group-to-user link is
        /// pulled only on full runs. In split mode with a list of groups, each clearance is fetched
        /// separately through its groupId, then removals and marks are handled once here after all
        /// groups. Otherwise each table is pulled in one pass and UpdateGeneric handles removals
        /// and marks itself.
        /// </summary>
        private bool UpdateGroups(bool bPartial, ref List<BaseData> lstGroupsReaders, ref List<BaseData> lstGroupsUsers, ref List<BaseData> lstGroupsZones, ref string sErr,
            List<BaseData> lstGroups = null)
        {
            bool bRet = true;
            List<BaseData> lstToRemove = new List<BaseData>();

            if (m_bSplitSync && lstGroups != null && lstGroups.Count > 0)
            {
                // Captured before the loop, so all three tables receive the same mark: the local
                // time when the split sync started.
                DateTime dTempLMD = DateTime.Now; //Update with top level sync time to reduce API calls
                foreach (BaseData data in lstGroups)
                {
                    if (bPartial == false)
                    {
                        // RemoveDMPrefix turns the stored external_id back into the API's
                        // clearance ID, which BuildGenericWhereClause uses as ClearanceID.
                        bRet = UpdateGeneric("Personnel Clearance Pair Not Expiring", "groups_users", RaiseGroupsUsersUpdated, RaiseGroupsUsersRemoved, bPartial, ref lstGroupsUsers, ref sErr,
                                null, MapGroupUser, null, m_lGroupUserDisplayProperties, RemoveDMPrefix(data.external_id));
                    }
                    if (bRet)
                    {
                        bRet = UpdateGeneric("Clearance Item", "groups_readers", RaiseGroupsReadersUpdated, RaiseGroupsReadersRemoved, bPartial, ref lstGroupsReaders, ref sErr,
                               null, MapGroupReader, null, m_lGroupItemsDisplayProperties, RemoveDMPrefix(data.external_id));
                    }
                    if (bRet)
                    {
                        bRet = UpdateGeneric("Clearance Item", "groups_zones", RaiseGroupsZonesUpdated, RaiseGroupsZonesRemoved, bPartial, ref lstGroupsZones, ref sErr,
                               null, MapGroupZone, null, m_lGroupItemsDisplayProperties, RemoveDMPrefix(data.external_id));
                    }

                    // The first failing clearance ends the method, before any removals or mark
                    // updates, and the lists keep what was collected so far.
                    if (bRet == false)
                        return bRet;
                }

                // Do deletes outside considering only one sync per clearance
                if (bRet && bPartial == false)
                {
                    // Runs only after every clearance succeeded, so each list holds the combined
                    // records of all groups.
                    lstToRemove = GetDeletedRecords("groups_users", lstGroupsUsers);
                    if (lstToRemove != null && lstToRemove.Count > 0)
                    {
                        RaiseGroupsUsersRemoved(lstToRemove);
                    }
                    if (lstToRemove != null)
                        lstToRemove.Clear();

                    lstToRemove = GetDeletedRecords("groups_readers", lstGroupsReaders);
                    if (lstToRemove != null && lstToRemove.Count > 0)
                    {
                        RaiseGroupsReadersRemoved(lstToRemove);
                    }
                    if (lstToRemove != null)
                        lstToRemove.Clear();

                    lstToRemove = GetDeletedRecords("groups_zones", lstGroupsZones);
                    if (lstToRemove != null && lstToRemove.Count > 0)
                    {
                        RaiseGroupsZonesRemoved(lstToRemove);
                    }
                }

                // In split mode the marks are saved on partial runs too, using dTempLMD instead of
                // the newest LastModifiedTime.
                if (bRet)
                {
                    string strLMD = "groups_users_last_modified";
                    m_dlastModifiedTimes[strLMD] = dTempLMD;
                    m_htSettings[strLMD] = m_dlastModifiedTimes[strLMD];
                    RaiseTableStateChangedFromDataManager(strLMD, m_dlastModifiedTimes[strLMD]);

                    strLMD = "groups_readers_last_modified";
                    m_dlastModifiedTimes[strLMD] = dTempLMD;
                    m_htSettings[strLMD] = m_dlastModifiedTimes[strLMD];
                    RaiseTableStateChangedFromDataManager(strLMD, m_dlastModifiedTimes[strLMD]);

                    strLMD = "groups_zones_last_modified";
                    m_dlastModifiedTimes[strLMD] = dTempLMD;
                    m_htSettings[strLMD] = m_dlastModifiedTimes[strLMD];
                    RaiseTableStateChangedFromDataManager(strLMD, m_dlastModifiedTimes[strLMD]);
                }
            }
            else
            {
                if (bPartial == false)
                {
                    bRet = UpdateGeneric("Personnel Clearance Pair Not Expiring", "groups_users", RaiseGroupsUsersUpdated, RaiseGroupsUsersRemoved, bPartial, ref lstGroupsUsers, ref sErr,
                                null, MapGroupUser, null, m_lGroupUserDisplayProperties);
                }
                if (bRet)
                {
                    bRet = UpdateGeneric("Clearance Item", "groups_readers", RaiseGroupsReadersUpdated, RaiseGroupsReadersRemoved, bPartial, ref lstGroupsReaders, ref sErr,
                           null, MapGroupReader, null, m_lGroupItemsDisplayProperties);
                }
                if (bRet)
                {
                    bRet = UpdateGeneric("Clearance Item", "groups_zones", RaiseGroupsZonesUpdated, RaiseGroupsZonesRemoved, bPartial, ref lstGroupsZones, ref sErr,
                           null, MapGroupZone, null, m_lGroupItemsDisplayProperties);
                }

            }

            return bRet;
        }

        /// <summary>
        /// Returns null for a null or empty object. For example, prefix "X_" and Name "Dept" give
        /// external_id "X_Dept", and LocalizedName becomes the display name.
        /// </summary>
        Ralvaria.Models.BaseData MapUDFData(JObject udf)
        {
            if (udf == null || !udf.HasValues)
                return null;

            UDFData udfData = new UDFData();
            udfData.external_id = GetExternalIDPrefix() + udf["Name"].ToString();
            udfData.name = udf["LocalizedName"].ToString();

            return udfData;
        }

        /// <summary>
        /// Turns one journal message into a BadgeActivityData and appends it to lstActivities. It
        /// skips empty messages, messages without PrimaryObjectIdentity, and messages already
        /// stored for the same user and timestamp. Any exception is logged and the message is
        /// dropped.
        /// </summary>
        void MapActivity(JObject j, ref List<BaseData> lstActivities)
        {
            if (j == null || String.IsNullOrEmpty(j.ToString()))
                return;

            if (!j.ContainsKey("PrimaryObjectIdentity"))
                return;

            BadgeActivityData badgeAct = new BadgeActivityData();
            int iID = -1;
            string sErr = "";

            try
            {
                string sPersonnel = j["PrimaryObjectIdentity"].ToString();
                string sMessageType = j["MessageType"].ToString();
                string sDoorID = j["SecondaryObjectIdentity"].ToString();

                badgeAct.external_id = GetExternalIDPrefix() + j["GUID"].ToString();
                badgeAct.external_data = GetExternalIDPrefix() + sPersonnel;
                badgeAct.timestamp = DateTime.Parse(j["MessageUTC"].ToString());
                System.DateTime.SpecifyKind(badgeAct.timestamp, DateTimeKind.Unspecified);
                // Only the exact message type "CardAdmitted" counts as granted; all others are
                // stored as not granted, with the type kept in notes.
                badgeAct.entry_granted = sMessageType == "CardAdmitted" ? true : false;
                badgeAct.notes = sMessageType;
                badgeAct.user_name = j["PrimaryObjectName"].ToString();
                // Finds the local user by the personnel identity in users.external_data; the
                // duplicate check below is skipped when this returns -1.
                badgeAct.user_id = g_dbConn.GetIDFromField(sPersonnel, "users", "external_data", 1, false, null, null, false);
                badgeAct.full_text = j["MessageText"].ToString();

                //See if this is a duplicate entry, return if found
                if (badgeAct.user_id != -1)
                {
                    // The FFFFFFF format drops trailing zeros, so 08:15:30.250 is written as
                    // 08:15:30.25, and a whole second has no fraction at all.
                    iID = g_dbConn.ExecuteScalarQuery("select id from badge_activities where user_id=" + badgeAct.user_id.ToString() + " AND timestamp='" + badgeAct.timestamp.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF") + "'", "", null, null, ref sErr);
                    // The same user and timestamp already stored as a muster activity also counts
                    // as a duplicate.
                    if (iID <= 0)
                        iID = g_dbConn.ExecuteScalarQuery("select id from muster_activities where user_id=" + badgeAct.user_id.ToString() + " AND timestamp='" + badgeAct.timestamp.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF") + "'", "", null, null, ref sErr);
                    if (iID > 0)
                        return;
                }

                //Now get Access Start and End zones based on door in/out
                badgeAct.door_id = g_dbConn.GetIDFromField(sDoorID, "doors", "external_data_2", 1, false, null, null, false);
                if (badgeAct.door_id > 0)
                {
                    // A message marked "(OUT)" means passage from the zone 2 side to the zone 1
                    // side; any other message is treated as zone 1 to zone 2. An empty zone field
                    // makes int.Parse throw, and the activity is then dropped.
                    if (badgeAct.full_text.Contains("(OUT)"))
                    {
                        // OUT, so start zone is zone 2 side of door
                        badgeAct.zone_end_id = int.Parse(g_dbConn.GetFieldFromID(badgeAct.door_id, "doors", "zone_1_id", "", null, null, "id", "", true));
                        badgeAct.zone_start_id = int.Parse(g_dbConn.GetFieldFromID(badgeAct.door_id, "doors", "zone_2_id", "", null, null, "id", "", true));
                    }
                    else
                    {
                        badgeAct.zone_start_id = int.Parse(g_dbConn.GetFieldFromID(badgeAct.door_id, "doors", "zone_1_id", "", null, null, "id", "", true));
                        badgeAct.zone_end_id = int.Parse(g_dbConn.GetFieldFromID(badgeAct.door_id, "doors", "zone_2_id", "", null, null, "id", "", true));
                    }
                }
                // Reached only when every lookup and parse above succeeded.
                lstActivities.Add(badgeAct);
            }
            catch (Exception e)
            {
                RaiseLoggedEvent("Error in MapActivity: " + modGeneral.GetExceptionText(e), LOG_TYPE.ERROR);
            }
        }



    }
}
