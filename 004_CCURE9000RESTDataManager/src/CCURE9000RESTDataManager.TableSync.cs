/*
 * Pulls access-control data from a remote server into local tables in three modes: a full sync, a
 * partial sync, and a sync of one chosen table. Each mode first opens a session with BeginSession,
 * then chains UpdateGeneric, UpdateCompanies, UpdateUsers and similar calls, each guarded by a
 * running bSuccess flag, so in the full and partial chains the first step that fails skips the
 * later guarded steps and leaves its message in sErr. UpdateGeneric gets a remote object type
 * name, a local table name, updated and removed event delegates, a partial flag, a list it fills
 * by ref, and one of three mapper delegate kinds. Companies run before users so the visitor
 * company ids gathered by UpdateCompanies can be passed to UpdateUsers. Each mode catches
 * exceptions, logs them with sErr, and returns its success flag.
 */
using Microsoft.AspNet.SignalR.Client;
using System;
using System.Collections.Generic;
using System.Data;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using Ralvaria.Forms;
using Ralvaria.Models;
using Ralvaria.Utilities;
using static Ralvaria.Utilities.Logging;
using Microsoft.AspNet.SignalR.Client.Http;
using Microsoft.AspNet.SignalR.Client.Transports;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using DataManagerBase;

namespace CCURE9000RESTDataManager
{
    public partial class CCURE9000RESTDataManager : DataManagerBase.cBaseDataManager
    {
        /// <summary>
        /// Syncs one table chosen by listName and returns true on success. Every path needs a live
        /// session first, and a connection failure returns false before any list is touched.
        /// ALL hands off to the full sync, which opens its own session. Any other
        /// list value that has no case is logged and returns true, because bSuccess still holds the
        /// session result.
        /// </summary>
        public override bool UpdateSingleTable(object sender, modDataManagerEnums.LISTS listName, bool bPartial, ref string sErr, ref object oPreviousSyncData)
        {
            // The start time goes to the action log before any network work, so a sync that stalls
            // in BeginSession still shows when it began.
            RaiseLoggedEvent($"Starting Single Table Sync: {DateTime.Now.ToLongTimeString()}", LOG_TYPE.ACTIONS);

            // BeginSession fills sErr on failure; the early return below means every case of the
            // switch starts with bSuccess equal to true.
            bool bSuccess = BeginSession(ref sErr);

            if (bSuccess == false)
            {
                RaiseLoggedEvent($"Unable to connect to CCURE due to error: {sErr}", LOG_TYPE.ERROR);

                return bSuccess;
            }

            // These lists are new on every call and are filled by ref only in the branch that uses
            // them; in any one call the others stay empty.
            List<BaseData> lstBadges = new List<BaseData>();
            List<BaseData> lstUsers = new List<BaseData>();
            List<BaseData> lstCompanies = new List<BaseData>();
            List<string> lstVisitorCompanies = new List<string>();
            List<BaseData> lstImages = new List<BaseData>();
            List<BaseData> lstGroups = new List<BaseData>();
            List<BaseData> lstGroupsUsers = new List<BaseData>();
            List<BaseData> lstGroupsReaders = new List<BaseData>();
            List<BaseData> lstGroupsZones = new List<BaseData>();
            List<BaseData> lstReaders = new List<BaseData>();
            List<BaseData> lstDoors = new List<BaseData>();
            List<BaseData> lstActivities = new List<BaseData>();
            List<BaseData> lstOccupancy = new List<BaseData>();
            List<BaseData> lstTimezones = new List<BaseData>();
            List<BaseData> lstTimezoneIntervals = new List<BaseData>();
            List<BaseData> lstZones = new List<BaseData>();

            try
            {
                switch (listName)
                {
                    case DataManagerBase.modDataManagerEnums.LISTS.ALL:
                        #region All
                        // UpdateTables keeps its own local sErr, so errors raised inside the full
                        // sync reach the log but not the caller's sErr.
                        bSuccess = UpdateTables(sender);
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.ZONES:
                        #region Zones
                        // Zones are mapped with a plain MapDelegate, and the call takes the
                        // caller's bPartial flag unchanged.
                        bSuccess = UpdateGeneric("SoftwareHouse.NextGen.Common.SecurityObjects.Area", "zones",
                            new RaiseUpdated(RaiseZonesUpdated), new RaiseRemoved(RaiseZonesRemoved),
                            bPartial, ref lstZones, ref sErr, new MapDelegate(MapZone),
                            displayProperties: m_lZoneDisplayProperties);
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.GROUPS:
                        #region Groups
                        // bSuccess is always true on entry to a case, so this guard always passes
                        // and the group pull decides the result.
                        if (bSuccess)
                            bSuccess = UpdateGeneric("Clearance", "groups",
                            new RaiseUpdated(RaiseGroupsUpdated), new RaiseRemoved(RaiseGroupsRemoved),
                            bPartial, ref lstGroups, ref sErr, new MapDelegate(MapGroup),
                            displayProperties: m_lGroupDisplayProperties);
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.GROUPS_USERS:
                        #region GroupsUsers
                        // With split sync on, group-user pairs are fetched one group at a time,
                        // filtered by groupId, instead of in a single request for all groups.
                        if (m_bSplitSync)
                        {
                            // Taken before any request is sent, so the time stored after the loop
                            // marks the start of this pull rather than its end.
                            DateTime dtModifiedFrom_last_modifiedhGroupsUsers = System.DateTime.Now;
                            RaiseLoggedEvent($"Split sync enabled, so pull groups.",
                                LOG_TYPE.ACTIONS);

                            // Groups are pulled with false for the partial flag, so lstGroups
                            // comes from a full pull and the loop below visits every group, not
                            // only changed ones.
                            bSuccess = UpdateGeneric("Clearance", "groups",
                                                      new RaiseUpdated(RaiseGroupsUpdated), new RaiseRemoved(RaiseGroupsRemoved),
                                                      false, ref lstGroups, ref sErr, new MapDelegate(MapGroup),
                                                      displayProperties: m_lGroupDisplayProperties);

                            // The same lstGroupsUsers is passed on every iteration and afterwards
                            // handed to GetDeletedRecords, so it has to carry the pairs of all
                            // groups together.
                            foreach (BaseData gh in lstGroups)
                            {
                                // Stops at the first group whose pull fails, leaving bSuccess
                                // false and the failing message in sErr for the log after the
                                // switch.
                                if (!bSuccess)
                                {
                                    break;
                                }

                                // groupId is the group's external_id after RemoveDMPrefix; this
                                // call uses MapDelegateDB, unlike the group pull above, which uses
                                // MapDelegate.
                                bSuccess = UpdateGeneric("Personnel Clearance Pair Not Expiring",
                                                        "groups_users",
                                                        new RaiseUpdated(RaiseGroupsUsersUpdated), new RaiseRemoved(RaiseGroupsUsersRemoved),
                                                        bPartial, ref lstGroupsUsers, ref sErr,
                                                        mapFunctionDB: new MapDelegateDB(MapGroupUser),
                                                        displayProperties: m_lGroupUserDisplayProperties,
                                                        groupId: RemoveDMPrefix(gh.external_id));
                            }

                            // The deletion pass and the stored timestamp are both skipped if any
                            // group failed, so a broken pull neither removes rows nor advances the
                            // last-modified time.
                            if (bSuccess)
                            {
                                // As in the readers and zones branches, deletions are worked out
                                // only on a full pull, since a partial pull returns just the
                                // changed rows. If deletedData comes back null, the Clear call
                                // below throws and is caught by the outer handler.
                                if (!bPartial)
                                {
                                    // GetDeletedRecords takes the table name and the pairs pulled
                                    // above; only a non-empty result is raised through
                                    // RaiseGroupsUsersRemoved.
                                    List<BaseData> deletedData = GetDeletedRecords("groups_users", lstGroupsUsers);
                                    if ((deletedData != null) && (deletedData.Count > 0))
                                        RaiseGroupsUsersRemoved(deletedData);

                                    //clean up
                                    deletedData.Clear();
                                }

                                // The key is written to m_dlastModifiedTimes, copied into
                                // m_htSettings, and then announced through
                                // RaiseTableStateChangedFromDataManager, in that order, so the
                                // event reports the value that was just stored.
                                string sModifiedFromLastModifiedName = "groups_users_last_modified";
                                m_dlastModifiedTimes[sModifiedFromLastModifiedName] = dtModifiedFrom_last_modifiedhGroupsUsers;
                                m_htSettings[sModifiedFromLastModifiedName] = m_dlastModifiedTimes[sModifiedFromLastModifiedName];
                                RaiseTableStateChangedFromDataManager(sModifiedFromLastModifiedName, m_dlastModifiedTimes[sModifiedFromLastModifiedName]);
                            }
                        }
                        else if (bSuccess)
                        {
                            // Without split sync, one request with no groupId covers the pairs of
                            // every group.
                            bSuccess = UpdateGeneric("Personnel Clearance Pair Not Expiring",
                                                     "groups_users",
                                                     new RaiseUpdated(RaiseGroupsUsersUpdated), new RaiseRemoved(RaiseGroupsUsersRemoved),
                                                     bPartial, ref lstGroupsUsers, ref sErr,
                                                     mapFunctionDB: new MapDelegateDB(MapGroupUser),
                                                     displayProperties: m_lGroupUserDisplayProperties);
                        }
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.GROUPS_READERS:
                        #region GroupsReaders
                        // Same flow as group-user pairs: a full group pull, one pull per group, a
                        // deletion pass on full pulls, then the stored timestamp.
                        if (m_bSplitSync)
                        {
                            // Captured before the group pull, so the saved time is the start of
                            // this sync.
                            DateTime dtModifiedFrom_last_modifiedhGroupReaders = System.DateTime.Now;
                            RaiseLoggedEvent($"Split sync enabled, so pull groups.",
                                LOG_TYPE.ACTIONS);

                            bSuccess = UpdateGeneric("Clearance", "groups",
                                                      new RaiseUpdated(RaiseGroupsUpdated), new RaiseRemoved(RaiseGroupsRemoved),
                                                      false, ref lstGroups, ref sErr, new MapDelegate(MapGroup),
                                                      displayProperties: m_lGroupDisplayProperties);

                            // Unlike the group-user loop, this one does not break on failure; once
                            // bSuccess is false the remaining groups are visited but no request is
                            // made.
                            foreach (BaseData gh in lstGroups)
                            {
                                if (bSuccess)
                                {
                                    bSuccess = UpdateGeneric("Clearance Item",
                                                             "groups_readers",
                                                             new RaiseUpdated(RaiseGroupsReadersUpdated), new RaiseRemoved(RaiseGroupsReadersRemoved),
                                                             bPartial, ref lstGroupsReaders, ref sErr,
                                                             mapFunctionDB: new MapDelegateDB(MapGroupReader),
                                                             displayProperties: m_lGroupItemsDisplayProperties,
                                                             groupId: RemoveDMPrefix(gh.external_id));
                                }
                            }

                            // Removals are computed only on a full pull that succeeded, from
                            // lstGroupsReaders as gathered across all groups.
                            if (bSuccess && !bPartial)
                            {
                                List<BaseData> deletedData = GetDeletedRecords("groups_readers", lstGroupsReaders);
                                if ((deletedData != null) && (deletedData.Count > 0))
                                    RaiseGroupsReadersRemoved(deletedData);

                                //clean up
                                deletedData.Clear();
                            }

                            if (bSuccess)
                            {
                                // Stored under its own key, so this pull does not move the
                                // timestamps of the other pair tables.
                                string sModifiedFromLastModifiedName = "groups_readers_last_modified";
                                m_dlastModifiedTimes[sModifiedFromLastModifiedName] = dtModifiedFrom_last_modifiedhGroupReaders;
                                m_htSettings[sModifiedFromLastModifiedName] = m_dlastModifiedTimes[sModifiedFromLastModifiedName];
                                RaiseTableStateChangedFromDataManager(sModifiedFromLastModifiedName, m_dlastModifiedTimes[sModifiedFromLastModifiedName]);
                            }
                        }
                        else if (bSuccess)
                        {
                            // With split sync off, a single request without groupId pulls the
                            // reader pairs of every group.
                            bSuccess = UpdateGeneric("Clearance Item",
                                                     "groups_readers",
                                                     new RaiseUpdated(RaiseGroupsReadersUpdated), new RaiseRemoved(RaiseGroupsReadersRemoved),
                                                     bPartial, ref lstGroupsReaders, ref sErr,
                                                     mapFunctionDB: new MapDelegateDB(MapGroupReader),
                                                     displayProperties: m_lGroupItemsDisplayProperties);
                        }
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.GROUPS_ZONES:
                        #region GroupsZones
                        // Group-zone pairs use the same Clearance Item type and group-items
                        // display properties as the reader pairs; MapGroupZone and the
                        // groups_zones table keep the two apart.
                        if (m_bSplitSync)
                        {
                            DateTime dtModifiedFrom_last_modifiedhGroupZones = System.DateTime.Now;
                            RaiseLoggedEvent($"Split sync enabled, so pull groups.",
                                LOG_TYPE.ACTIONS);

                            // bSuccess is always true here, so the group pull always runs on this
                            // path.
                            if (bSuccess)
                            {
                                bSuccess = UpdateGeneric("Clearance", "groups",
                                                          new RaiseUpdated(RaiseGroupsUpdated), new RaiseRemoved(RaiseGroupsRemoved),
                                                           false, ref lstGroups, ref sErr, new MapDelegate(MapGroup),
                                                           displayProperties: m_lGroupDisplayProperties);
                            }

                            // Each group's zone pairs go into the shared lstGroupsZones; once a
                            // pull fails, the remaining groups are skipped without requests.
                            foreach (BaseData gh in lstGroups)
                            {
                                if (bSuccess)
                                {
                                    bSuccess = UpdateGeneric("Clearance Item",
                                                             "groups_zones",
                                                             new RaiseUpdated(RaiseGroupsZonesUpdated), new RaiseRemoved(RaiseGroupsZonesRemoved),
                                                             bPartial, ref lstGroupsZones, ref sErr,
                                                             mapFunctionDB: new MapDelegateDB(MapGroupZone),
                                                             displayProperties: m_lGroupItemsDisplayProperties,
                                                             groupId: RemoveDMPrefix(gh.external_id));
                                }
                            }

                            // A non-empty result from GetDeletedRecords is raised as removals;
                            // this branch does not clear the list afterward.
                            if (bSuccess && !bPartial)
                            {
                                List<BaseData> deletedData = GetDeletedRecords("groups_zones", lstGroupsZones);
                                if ((deletedData != null) && (deletedData.Count > 0))
                                    RaiseGroupsZonesRemoved(deletedData);
                            }

                            if (bSuccess)
                            {
                                // Same three-step save as the other split branches: the
                                // dictionary, the settings table, then the state-changed event.
                                string sModifiedFromLastModifiedName = "groups_zones_last_modified";
                                m_dlastModifiedTimes[sModifiedFromLastModifiedName] = dtModifiedFrom_last_modifiedhGroupZones;
                                m_htSettings[sModifiedFromLastModifiedName] = m_dlastModifiedTimes[sModifiedFromLastModifiedName];
                                RaiseTableStateChangedFromDataManager(sModifiedFromLastModifiedName, m_dlastModifiedTimes[sModifiedFromLastModifiedName]);
                            }
                        }
                        else if (bSuccess)
                        {
                            bSuccess = UpdateGeneric("Clearance Item",
                                                     "groups_zones",
                                                     new RaiseUpdated(RaiseGroupsZonesUpdated), new RaiseRemoved(RaiseGroupsZonesRemoved),
                                                     bPartial, ref lstGroupsZones, ref sErr,
                                                     mapFunctionDB: new MapDelegateDB(MapGroupZone),
                                                     displayProperties: m_lGroupItemsDisplayProperties);
                        }
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.USERS:
                        #region Users
                        // lstVisitorCompanies is still empty on this path because companies are
                        // not pulled here, so UpdateUsers receives no visitor company ids.
                        if (bSuccess)
                            bSuccess = UpdateUsers(bPartial, lstVisitorCompanies, ref sErr);

                        // Clearance user profiles are refreshed only after the user pull succeeds,
                        // so they are built against the current user set.
                        if (bSuccess)
                            bSuccess = UpdateClearanceUserProfiles(ref sErr);
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.BADGES:
                        #region Badges
                        // Badges are the one type mapped with MapDelegateFromSE, passed by name
                        // because the positional mapper slot holds a MapDelegate.
                        if (bSuccess)
                            bSuccess = UpdateGeneric("Credential", "badges",
                            new RaiseUpdated(RaiseBadgesUpdated), new RaiseRemoved(RaiseBadgesRemoved),
                            bPartial, ref lstBadges, ref sErr, mapFunctionFromSE: new MapDelegateFromSE(MapBadge),
                            displayProperties: m_lBadgeDisplayProperties);
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.READERS:
                        #region Readers
                        // Readers take the caller's bPartial unchanged and use the reader display
                        // properties.
                        bSuccess = UpdateGeneric("Reader", "readers",
                            new RaiseUpdated(RaiseReadersUpdated), new RaiseRemoved(RaiseReadersRemoved),
                            bPartial, ref lstReaders, ref sErr, new MapDelegate(MapReader),
                            displayProperties: m_lReaderDisplayProperties);
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.COMPANIES:
                        #region Companies
                        // singleSync true skips the visitor company lookup and, when companies are
                        // turned off, logs that they are not being pulled.
                        bSuccess = UpdateCompanies(bPartial, true, ref sErr, ref lstCompanies, ref lstVisitorCompanies);
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.DOORS:
                        #region Doors
                        if (bSuccess)
                            bSuccess = UpdateGeneric("SoftwareHouse.NextGen.Common.SecurityObjects.Door", "doors",
                            new RaiseUpdated(RaiseDoorsUpdated), new RaiseRemoved(RaiseDoorsRemoved),
                            bPartial, ref lstDoors, ref sErr, mapFunctionDB: new MapDelegateDB(MapDoor),
                            displayProperties: m_lDoorDisplayProperties);
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.ACTIVITIES:
                        #region Activities
                        // UpdateActivities does not receive sErr, so if it fails the log after the
                        // switch shows whatever sErr held before this call.
                        bSuccess = UpdateActivities(sender);
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.PICTURES:
                        #region Pictures
                        // With m_bDownloadPictures off, nothing is pulled, bSuccess stays true,
                        // and only an action log line records the skip.
                        if (m_bDownloadPictures)
                        {
                            bSuccess = UpdateGeneric("Images", "pictures",
                                new RaiseUpdated(RaisePicturesUpdated), new RaiseRemoved(RaisePicturesRemoved),
                                bPartial, ref lstImages, ref sErr, new MapDelegate(MapPictureToUser),
                                displayProperties: m_lImageDisplayProperties);
                        }
                        else
                        {
                            RaiseLoggedEvent($"Not pulling pictures, must change in data manager settings.",
                                            LOG_TYPE.ACTIONS);
                        }
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.OCCUPANCY:
                        #region Occupancy
                        // Like activities, occupancy is called with sender only and leaves sErr
                        // unchanged.
                        bSuccess = UpdateOccupancy(sender);
                        #endregion
                        break;
                    case modDataManagerEnums.LISTS.TIMEZONES:
                        #region Timezones
                        if (bSuccess)
                            bSuccess = UpdateGeneric("Schedule", "timezones",
                            new RaiseUpdated(RaiseTimezonesUpdated), new RaiseRemoved(RaiseTimezonesRemoved),
                            bPartial, ref lstTimezones, ref sErr, new MapDelegate(MapTimezone),
                            displayProperties: m_lTimezoneDisplayProperties);
                        #endregion
                        break;

                    case modDataManagerEnums.LISTS.TIMEZONE_INTERVALS:
                        #region TimezoneIntervals
                        // No displayProperties argument is passed here, so UpdateGeneric uses that
                        // parameter's default for timezone intervals.
                        if (bSuccess)
                            bSuccess = UpdateGeneric("Time Interval", "timezone_intervals",
                            new RaiseUpdated(RaiseTimezoneIntervalsUpdated), new RaiseRemoved(RaiseTimezoneIntervalsRemoved),
                            bPartial, ref lstTimezoneIntervals, ref sErr, new MapDelegate(MapTimeZoneInterval));
                        #endregion
                        break;
                    default:
                        RaiseLoggedEvent($"Custom Table Sync Not Supported for {listName}", LOG_TYPE.ERROR);
                        break;
                }

                // A single failure log covers every case; sErr carries the detail set by whichever
                // call failed.
                if (!bSuccess)
                {
                    RaiseLoggedEvent($"Single Table Sync failure due to error: {sErr}", LOG_TYPE.ERROR);
                }
            }
            catch (Exception ex)
            {
                // The exception text is put in front of the existing sErr, so an earlier error
                // message is kept. bSuccess is not changed here, so the method returns the value
                // it held when the exception was thrown.
                sErr = $"Single Table Sync failure due to error: {modGeneral.GetExceptionText(ex, 25)}\n{sErr}";
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR);
            }

            return bSuccess;
        }

        /// <summary>
        /// Partial sync: companies, users, pictures and badges are pulled with the partial flag
        /// set, while groups, readers, zones, doors, timezones, intervals and the group-reader and
        /// group-zone pairs are pulled in full. Group-user pairs and clearance user profiles are
        /// not refreshed in this mode.
        /// </summary>
        public override bool UpdatePartialTables(object sender)
        {
            RaiseLoggedEvent($"Starting Partial Sync: {DateTime.Now.ToLongTimeString()}", LOG_TYPE.ACTIONS);

            // sErr is local, so failure detail from this sync only reaches the log and never
            // reaches the caller.
            string sErr = "";
            bool bSuccess = BeginSession(ref sErr);

            if (bSuccess == false)
            {
                RaiseLoggedEvent($"Unable to connect to CCURE due to error: {sErr}", LOG_TYPE.ERROR);

                return bSuccess;
            }

            List<BaseData> lstBadges = new List<BaseData>();
            List<BaseData> lstUsers = new List<BaseData>();
            List<BaseData> lstCompanies = new List<BaseData>();
            List<string> lstVisitorCompanies = new List<string>();
            List<BaseData> lstImages = new List<BaseData>();
            List<BaseData> lstGroups = new List<BaseData>();
            List<BaseData> lstGroupsUsers = new List<BaseData>();
            List<BaseData> lstGroupsReaders = new List<BaseData>();
            List<BaseData> lstGroupsZones = new List<BaseData>();
            List<BaseData> lstReaders = new List<BaseData>();
            List<BaseData> lstDoors = new List<BaseData>();
            List<BaseData> lstTimezones = new List<BaseData>();
            List<BaseData> lstTimezoneIntervals = new List<BaseData>();
            List<BaseData> lstZones = new List<BaseData>();

            try
            {
                // Runs first with singleSync false, so when visitor mapping is on,
                // lstVisitorCompanies is filled from the companies table before UpdateUsers reads
                // it.
                bSuccess = UpdateCompanies(true, false, ref sErr, ref lstCompanies, ref lstVisitorCompanies);

                // Groups are pulled in full even in this mode, with false for the partial flag.
                if (bSuccess)
                    bSuccess = UpdateGeneric("Clearance", "groups",
                        new RaiseUpdated(RaiseGroupsUpdated), new RaiseRemoved(RaiseGroupsRemoved),
                        false, ref lstGroups, ref sErr, new MapDelegate(MapGroup),
                        displayProperties: m_lGroupDisplayProperties);

                // Readers and the zones below are pulled in full before the pair tables that
                // follow.
                if (bSuccess)
                    bSuccess = UpdateGeneric("Reader", "readers",
                        new RaiseUpdated(RaiseReadersUpdated), new RaiseRemoved(RaiseReadersRemoved),
                        false, ref lstReaders, ref sErr, new MapDelegate(MapReader),
                        displayProperties: m_lReaderDisplayProperties);

                if (bSuccess)
                    bSuccess = UpdateGeneric("SoftwareHouse.NextGen.Common.SecurityObjects.Area", "zones",
                        new RaiseUpdated(RaiseZonesUpdated), new RaiseRemoved(RaiseZonesRemoved),
                        false, ref lstZones, ref sErr, new MapDelegate(MapZone),
                        displayProperties: m_lZoneDisplayProperties);

                if (bSuccess)
                    bSuccess = UpdateGeneric("SoftwareHouse.NextGen.Common.SecurityObjects.Door", "doors",
                        new RaiseUpdated(RaiseDoorsUpdated), new RaiseRemoved(RaiseDoorsRemoved),
                        false, ref lstDoors, ref sErr, mapFunctionDB: new MapDelegateDB(MapDoor),
                        displayProperties: m_lDoorDisplayProperties);

                if (bSuccess)
                    bSuccess = UpdateGeneric("Schedule", "timezones",
                        new RaiseUpdated(RaiseTimezonesUpdated), new RaiseRemoved(RaiseTimezonesRemoved),
                        false, ref lstTimezones, ref sErr, new MapDelegate(MapTimezone),
                        displayProperties: m_lTimezoneDisplayProperties);

                if (bSuccess)
                    bSuccess = UpdateGeneric("Time Interval", "timezone_intervals",
                        new RaiseUpdated(RaiseTimezoneIntervalsUpdated), new RaiseRemoved(RaiseTimezoneIntervalsRemoved),
                        false, ref lstTimezoneIntervals, ref sErr, new MapDelegate(MapTimeZoneInterval));

                // Reader pairs are pulled with no groupId, in one pass, whatever m_bSplitSync is
                // set to.
                if (bSuccess)
                    bSuccess = UpdateGeneric("Clearance Item",
                        "groups_readers",
                        new RaiseUpdated(RaiseGroupsReadersUpdated), new RaiseRemoved(RaiseGroupsReadersRemoved),
                        false, ref lstGroupsReaders, ref sErr,
                        mapFunctionDB: new MapDelegateDB(MapGroupReader),
                        displayProperties: m_lGroupItemsDisplayProperties);

                // Zone pairs are likewise pulled in full with no groupId.
                if (bSuccess)
                    bSuccess = UpdateGeneric("Clearance Item",
                        "groups_zones",
                        new RaiseUpdated(RaiseGroupsZonesUpdated), new RaiseRemoved(RaiseGroupsZonesRemoved),
                        false, ref lstGroupsZones, ref sErr,
                        mapFunctionDB: new MapDelegateDB(MapGroupZone),
                        displayProperties: m_lGroupItemsDisplayProperties);

                // Users run after the companies step, which supplies lstVisitorCompanies.
                if (bSuccess)
                    bSuccess = UpdateUsers(true, lstVisitorCompanies, ref sErr);

                // Pictures are pulled only when downloading is enabled, and as a partial pull in
                // this mode.
                if ((bSuccess) && m_bDownloadPictures)
                    UpdateGeneric("Images", "pictures",
                        new RaiseUpdated(RaisePicturesUpdated), new RaiseRemoved(RaisePicturesRemoved),
                        true, ref lstImages, ref sErr, new MapDelegate(MapPictureToUser),
                        displayProperties: m_lImageDisplayProperties);

                // Badges are pulled last, as a partial pull after users.
                if (bSuccess)
                    bSuccess = UpdateGeneric("Credential", "badges",
                        new RaiseUpdated(RaiseBadgesUpdated), new RaiseRemoved(RaiseBadgesRemoved),
                        true, ref lstBadges, ref sErr, mapFunctionFromSE: new MapDelegateFromSE(MapBadge),
                        displayProperties: m_lBadgeDisplayProperties);

                // The outcome is logged once at the end of the chain; a failure message includes
                // the sErr from the step that failed.
                if (bSuccess)
                {
                    RaiseLoggedEvent($"Partial Sync Success", LOG_TYPE.ACTIONS);
                }
                else
                {
                    RaiseLoggedEvent($"Partial Sync Failure: {sErr}", LOG_TYPE.ERROR);
                }
            }
            catch (Exception ex)
            {
                // The exception text is put in front of sErr; bSuccess is returned as it stood
                // when the exception was thrown.
                sErr = $"Partial Sync failure due to error: {modGeneral.GetExceptionText(ex, 25)}\n{sErr}";
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR);
            }

            return bSuccess;
        }

        /// <summary>
        /// Full sync: every pull passes false for the partial flag. Groups, readers, zones, doors,
        /// timezones and intervals come first; then companies, users, pictures and badges; then
        /// UpdateGroups and clearance user profiles last, with each step running only if all
        /// earlier ones succeeded.
        /// </summary>
        public override bool UpdateTables(object sender)
        {
            RaiseLoggedEvent($"Starting Full Sync: {DateTime.Now.ToLongTimeString()}", LOG_TYPE.ACTIONS);

            string sErr = "";
            // A new session is opened here even when UpdateSingleTable has already opened one
            // before handing the ALL case over.
            bool bSuccess = BeginSession(ref sErr);

            if (bSuccess == false)
            {
                RaiseLoggedEvent($"Unable to connect to CCURE due to error: {sErr}", LOG_TYPE.ERROR);

                return bSuccess;
            }

            List<BaseData> lstBadges = new List<BaseData>();
            List<BaseData> lstUsers = new List<BaseData>();
            List<BaseData> lstCompanies = new List<BaseData>();
            List<string> lstVisitorCompanies = new List<string>();
            List<BaseData> lstImages = new List<BaseData>();
            List<BaseData> lstGroups = new List<BaseData>();
            List<BaseData> lstGroupsUsers = new List<BaseData>();
            List<BaseData> lstGroupsReaders = new List<BaseData>();
            List<BaseData> lstGroupsZones = new List<BaseData>();
            List<BaseData> lstReaders = new List<BaseData>();
            List<BaseData> lstDoors = new List<BaseData>();
            List<BaseData> lstActivities = new List<BaseData>();
            List<BaseData> lstOccupancy = new List<BaseData>();
            List<BaseData> lstTimezones = new List<BaseData>();
            List<BaseData> lstTimezoneIntervals = new List<BaseData>();
            List<BaseData> lstZones = new List<BaseData>();

            try
            {
                // Groups come first because lstGroups, filled here, is passed to UpdateGroups near
                // the end.
                if (bSuccess)
                    bSuccess = UpdateGeneric("Clearance", "groups",
                        new RaiseUpdated(RaiseGroupsUpdated), new RaiseRemoved(RaiseGroupsRemoved),
                        false, ref lstGroups, ref sErr, new MapDelegate(MapGroup),
                        displayProperties: m_lGroupDisplayProperties);

                if (bSuccess)
                    bSuccess = UpdateGeneric("Reader", "readers",
                        new RaiseUpdated(RaiseReadersUpdated), new RaiseRemoved(RaiseReadersRemoved),
                        false, ref lstReaders, ref sErr, new MapDelegate(MapReader),
                        displayProperties: m_lReaderDisplayProperties);

                if (bSuccess)
                    bSuccess = UpdateGeneric("SoftwareHouse.NextGen.Common.SecurityObjects.Area", "zones",
                        new RaiseUpdated(RaiseZonesUpdated), new RaiseRemoved(RaiseZonesRemoved),
                        false, ref lstZones, ref sErr, new MapDelegate(MapZone),
                        displayProperties: m_lZoneDisplayProperties);

                if (bSuccess)
                    bSuccess = UpdateGeneric("SoftwareHouse.NextGen.Common.SecurityObjects.Door", "doors",
                        new RaiseUpdated(RaiseDoorsUpdated), new RaiseRemoved(RaiseDoorsRemoved),
                        false, ref lstDoors, ref sErr, mapFunctionDB: new MapDelegateDB(MapDoor),
                        displayProperties: m_lDoorDisplayProperties);

                if (bSuccess)
                    bSuccess = UpdateGeneric("Schedule", "timezones",
                        new RaiseUpdated(RaiseTimezonesUpdated), new RaiseRemoved(RaiseTimezonesRemoved),
                        false, ref lstTimezones, ref sErr, new MapDelegate(MapTimezone),
                        displayProperties: m_lTimezoneDisplayProperties);

                if (bSuccess)
                    bSuccess = UpdateGeneric("Time Interval", "timezone_intervals",
                        new RaiseUpdated(RaiseTimezoneIntervalsUpdated), new RaiseRemoved(RaiseTimezoneIntervalsRemoved),
                        false, ref lstTimezoneIntervals, ref sErr, new MapDelegate(MapTimeZoneInterval));

                // singleSync false lets UpdateCompanies collect visitor company ids into
                // lstVisitorCompanies for the user pull that follows.
                if (bSuccess)
                    bSuccess = UpdateCompanies(false, false, ref sErr, ref lstCompanies, ref lstVisitorCompanies);

                // Users receive the visitor company ids gathered by the companies step just above.
                if (bSuccess)
                    bSuccess = UpdateUsers(false, lstVisitorCompanies, ref sErr);

                // Unlike the partial sync, a picture failure here stops the rest of the chain,
                // because the result is stored in bSuccess.
                if (bSuccess && m_bDownloadPictures)
                    bSuccess = UpdateGeneric("Images", "pictures",
                        new RaiseUpdated(RaisePicturesUpdated), new RaiseRemoved(RaisePicturesRemoved),
                        false, ref lstImages, ref sErr, new MapDelegate(MapPictureToUser),
                        displayProperties: m_lImageDisplayProperties);

                // Badges run after users and pictures are in place.
                if (bSuccess)
                    bSuccess = UpdateGeneric("Credential", "badges",
                        new RaiseUpdated(RaiseBadgesUpdated), new RaiseRemoved(RaiseBadgesRemoved),
                        false, ref lstBadges, ref sErr, mapFunctionFromSE: new MapDelegateFromSE(MapBadge),
                        displayProperties: m_lBadgeDisplayProperties);

                // UpdateGroups gets the groups from the first step plus the three pair lists by
                // ref; it runs after users, readers and zones have been pulled.
                if (bSuccess)
                    bSuccess = UpdateGroups(false, ref lstGroupsUsers, ref lstGroupsReaders, ref lstGroupsZones, ref sErr, lstGroups);

                // Clearance user profiles come last, after users and group data are refreshed.
                if (bSuccess)
                    bSuccess = UpdateClearanceUserProfiles(ref sErr);

                if (bSuccess)
                {
                    // Success is logged only when every step in the chain returned true.
                    RaiseLoggedEvent($"Full Sync Success", LOG_TYPE.ACTIONS);
                }
                else
                {
                    RaiseLoggedEvent($"Full Sync Failure: {sErr}", LOG_TYPE.ERROR);
                }
            }
            catch (Exception ex)
            {
                // The exception text comes first and the earlier sErr is kept after a line break.
                sErr = $"Full Sync failure due to error: {modGeneral.GetExceptionText(ex, 25)}\n{sErr}";
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR);
            }

            return bSuccess;
        }

        /// <summary>
        /// Pulls companies from Personnel Type objects when m_bPersonnelTypeForCompany is set. In
        /// full and partial syncs it also reads the visitor companies back from the local companies
        /// table. It returns true when companies are turned off.
        /// </summary>
        private bool UpdateCompanies(bool bPartial, bool singleSync, ref string sErr, ref List<BaseData> lstCompanies,
                                     ref List<string> lstVisitorCompanies)
        {
            // Starts true so a disabled company pull counts as success and does not stop the
            // caller's chain.
            bool bSuccess = true;

            if (m_bPersonnelTypeForCompany)
            {
                // Personnel Type records are stored as the companies table using MapCompany and
                // the company display properties.
                bSuccess = UpdateGeneric("Personnel Type", "companies",
                    new RaiseUpdated(RaiseCompaniesUpdated), new RaiseRemoved(RaiseCompaniesRemoved),
                    bPartial, ref lstCompanies, ref sErr, new MapDelegate(MapCompany),
                    displayProperties: m_lCompanyDisplayProperties);

                // The visitor lookup runs only when m_bMapVisitor is set and this is not a
                // single-table sync, so the single COMPANIES case never fills lstVisitorCompanies.
                if (m_bMapVisitor && !singleSync)
                {
                    // Reads the local table after the pull above: rows with external_data equal to
                    // 'True' and no deleted_at. Each external_id is stripped by RemoveDMPrefix and
                    // appended; the list is neither cleared first nor checked for duplicates.
                    foreach (DataRow drVisitCompanies in g_dbConn.GetDataRowsBySQL("SELECT external_id FROM companies WHERE external_data = 'True' AND deleted_at is NULL", null, null, ref sErr))
                    {
                        lstVisitorCompanies.Add(RemoveDMPrefix(drVisitCompanies["external_id"].ToString()));
                    }
                }
            }
            else if (singleSync)
            {
                // This message is logged only for a single-table sync; full and partial syncs skip
                // companies without logging.
                RaiseLoggedEvent($"Companies currently not being pulled. Change in data manager settings.",
                            LOG_TYPE.ACTIONS);
            }

            // With companies turned off, this is the initial true, and lstCompanies and
            // lstVisitorCompanies are returned unchanged.
            return bSuccess;
        }
    }
}
