/*
 * Runs CCURE's live change feed over a SignalR hub and the timed pull of card activity from the
 * CCURE journal. StartWatchingTables opens the hub connection and, if a keep-alive interval is
 * set, starts a timer that stops and restarts watching on every tick. StopWatchingTables disposes
 * that timer before closing the connection. Each pushed event enters SoftwareEventHandler, which
 * either puts it on the message queue (it comes back later through
 * ProcessMessageQueueSoftwareEventList) or maps it straight away. ProcessObject picks a mapper
 * from the object's class type and then stamps deletions, while UpdateActivities opens a session
 * and pulls card events since the last sync.
 */
#define TRACE

using CCURE9000RESTDataManager.Api;
using CCURE9000RESTDataManager.Model;
using DataManagerBase;
using Microsoft.AspNet.SignalR.Client;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using Ralvaria.Forms;
using Ralvaria.Models;
using Ralvaria.Utilities;
using static Ralvaria.Utilities.Logging;

namespace CCURE9000RESTDataManager
{
    public partial class CCURE9000RESTDataManager : cBaseDataManager
    {
        /// <summary>
        /// Returns true at once when there is no event session to cancel. If the hub is missing or
        /// not connected, it returns false and keeps the session id. Otherwise it sends one
        /// unsubscribe per entry in eventTypes, all at the same time. Only after every call has
        /// finished does it dispose notifySub and clear the session id. If any call faults,
        /// Task.WhenAll rethrows, the error is logged, false is returned and the session id is
        /// kept.
        /// </summary>
        private async Task<bool> UnregisterNotifications()
        {
            bool ret = false;
            if (string.IsNullOrEmpty(m_sSessionForEvents)) return true;
            if (hub != null && hub.State == ConnectionState.Connected)
            {
                var tasks = new List<Task>();
                try
                {
                    foreach (var eventTypeName in eventTypes)
                    {
                        tasks.Add(myhubproxy.Invoke<object>("unsubscribeForNotifications", m_sSessionForEvents, eventTypeName));
                    }
                    await Task.WhenAll(tasks);
                    ret = true;
                    if (notifySub != null) notifySub.Dispose();
                    notifySub = null;
                    m_sSessionForEvents = null;
                }
                catch (Exception y)
                {
                    ret = false;
                    RaiseLoggedEvent("Exception in unregister events: " + modGeneral.GetExceptionText(y), LOG_TYPE.ERROR);
                }
            }
            return ret;
        }

        /// <summary>
        /// Tries again and again with no limit on attempts, waiting 5 seconds before every try, the
        /// first one included. A try counts only when GetStatus succeeds and the SignalR connection
        /// then starts. The loop exits only on success, so the method never returns false.
        /// </summary>
        private async Task<bool> BeginSignalRReconnection()
        {
            string sErr = "";
            bool ret = false;
            RaiseLoggedEvent($"Beginning CCURE reconnect attempts...", LOG_TYPE.DEBUG);
            while (!ret)
            {
                await Task.Delay(5000);
                ret = GetStatus(ref sErr);
                if (ret)
                {
                    RaiseLoggedEvent($"Connected to CCURE, attempting to reconnect signalR...", LOG_TYPE.DEBUG);
                    ret = StartSignalRConnection(ref sErr);
                }
            }
            return ret;
        }

        public override void StartWatchingTables()
        {
            base.StartWatchingTables();
            string sErr = "";
            if (!m_bPersonnelTypeForCompany)
            {
                // Drops the PersonnelType subscription before connecting when personnel types are
                // not mapped to companies. Removing an entry that is absent does nothing, so the
                // repeated calls made by the keep-alive restart do no harm.
                eventTypes.Remove("SoftwareHouse.NextGen.Common.SecurityObjects.PersonnelType");
            }
            // A failed start is only logged; the keep-alive timer below is still created, so its
            // next tick tries again.
            if (!StartSignalRConnection(ref sErr))
            {
                RaiseLoggedEvent("Failed to start signalR connection: " + sErr, LOG_TYPE.ERROR);
            }
            if (m_iKeepAliveMins > 0)
            {
                // The first tick comes one interval after start and then repeats at that interval.
                // For example, 30 gives a full stop-and-restart every 30 minutes.
                m_KeepAliveSignalRTimer = new System.Threading.Timer(KeepSignalRAlive, null, TimeSpan.FromMinutes(m_iKeepAliveMins), TimeSpan.FromMinutes(m_iKeepAliveMins));
            }
        }

        /// <summary>
        /// Runs on a timer thread. StopWatchingTables disposes the timer that fired this tick, and
        /// StartWatchingTables creates a new one, so each tick replaces its own timer.
        /// </summary>
        private void KeepSignalRAlive(object state)
        {
            StopWatchingTables();
            StartWatchingTables();
        }

        public bool CheckActiveSession(ref string sErr)
        {
            // Returns false without calling the server when the base path or session id is empty;
            // sErr is left unchanged in that case.
            if (string.IsNullOrEmpty(ApiGenerator.BasePath) || string.IsNullOrEmpty(ApiGenerator.SessionId))
            {
                return false;
            }
            else
            {
                return ApiGenerator.CheckActiveSession(ref sErr);
            }
        }

        public override void StopWatchingTables()
        {
            // The timer is disposed before the connection is stopped, so no further keep-alive
            // ticks are scheduled. Dispose does not wait for a tick that is already running.
            if (m_KeepAliveSignalRTimer != null)
            {
                m_KeepAliveSignalRTimer.Dispose();
                m_KeepAliveSignalRTimer = null;
            }
            base.StopWatchingTables();
            string sErr = "";
            if (!StopSignalRConnection(ref sErr))
            {
                RaiseLoggedEvent("Failed to stop SignalR notifications with error: " + sErr, LOG_TYPE.ERROR);
            }
        }

        public override bool ProcessMessageQueueSoftwareEventList(object obj, ref List<BaseData> lst, DbConnection conn, DbTransaction trans, ref string sErr)
        {
            try
            {
                // The queued object's text is turned back into a CCURERestEvent. If it
                // deserializes to another type the cast throws, and the error is logged with false
                // returned. Records are added to lst and mapped inside the caller's connection and
                // transaction.
                CCURERestEvent eventData = (CCURERestEvent)DeserializeSoftwareEventObject(obj.ToString());
                return ProcessCCURESoftwareEvent(eventData, ref lst, conn, trans);
            }
            catch (Exception x)
            {
                RaiseLoggedEvent("Error in deserialize software event obj, " + modGeneral.GetExceptionText(x), LOG_TYPE.ERROR);
                return false;
            }
        }

        private void SoftwareEventHandler(CCURERestEvent eventData)
        {
            string sErr = "";
            // The payload is parsed here only to get a class name for the log lines. A parse error
            // is not caught in this method. Journal events are labelled "Journal" and no class
            // type is read from them.
            dynamic obj = JObject.Parse(eventData.dsoString);
            string sClassName = "";
            if (!eventData.isJournalEvent)
            {
                sClassName = obj.ClassType.ToString();
                sClassName = sClassName.Split('.').Last();
            }
            else
            {
                sClassName = "Journal";
            }

            // With the queue disabled, an error is logged but the event is still mapped inline.
            // This happens without a database connection or transaction, and the results are
            // raised directly.
            if (!m_bEnableMSMQ)
            {
                //no MSMQ, go ahead and process event.
                RaiseLoggedEvent("Please enable MSMQ for watching tables.", LOG_TYPE.ERROR);
                List<BaseData> lstEventsForXPE = new List<BaseData>();
                ProcessCCURESoftwareEvent(eventData, ref lstEventsForXPE);
                RaiseMessageQueueDataChanged(lstEventsForXPE);
            }
            else
            {
                // On failure the event is logged with the error and then dropped; it is neither
                // retried nor mapped.
                if (InsertSoftwareEventObjectIntoMessageQueue(eventData, ref sErr))
                {
                    RaiseLoggedEvent("Software Event Inserted for: " + sClassName + " at " + DateTime.Now.ToString(), LOG_TYPE.VERBOSE);
                }
                else
                {
                    RaiseLoggedEvent("Software Event Inserted Failed for: " + sClassName + " at " + DateTime.Now.ToString() + "\nError: " + sErr, LOG_TYPE.ERROR);
                }
            }
        }

        private bool ProcessCCURESoftwareEvent(CCURERestEvent eventData, ref List<BaseData> eventXPEData, DbConnection conn = null, DbTransaction trans = null)
        {
            try
            {
                // JObject.Parse throws on bad JSON rather than returning null, and that exception
                // is caught below.
                var obj = JObject.Parse(eventData.dsoString);
                if (obj == null) return false;
                // ProcessObject returns true whenever it finishes without throwing, so false here
                // comes only from a caught exception. LastObjectEvent is updated only on success.
                if (ProcessObject(eventData, ref eventXPEData, conn, trans))
                {
                    LastObjectEvent = eventData;
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception x)
            {
                RaiseLoggedEvent("Error in process event, " + modGeneral.GetExceptionText(x), LOG_TYPE.ERROR);
                return false;
            }
        }

        private List<BaseData> GetExtraUDFs(ref string sErr)
        {
            List<BaseData> ret = new List<BaseData>();
            try
            {
                // Reads the Personnel schema and keeps the entries whose IsUdf is true. Each
                // mapped UDF is returned and its external id, without the DM prefix, is appended
                // to m_lUserDisplayProperties.
                var schemaResponses = ApiGenerator.GetSchema("SoftwareHouse.NextGen.Common.SecurityObjects.Personnel", ref sErr);
                if (schemaResponses != null && schemaResponses.Count > 0)
                {
                    foreach (JObject schemaResponse in schemaResponses)
                    {
                        // bool.Parse throws on a missing or non-boolean IsUdf. That ends the loop,
                        // and the UDFs gathered so far are still returned after the error is
                        // logged.
                        if (bool.Parse(schemaResponse["IsUdf"].ToString()))
                        {
                            BaseData udf = MapUDFData(schemaResponse);
                            if (udf != null)
                            {
                                ret.Add(udf);
                                m_lUserDisplayProperties.Add(RemoveDMPrefix(udf.external_id));
                            }
                        }
                    }
                }
            }
            catch (Exception x)
            {
                RaiseLoggedEvent("Error in pulling CCURE User UDFs: " + modGeneral.GetExceptionText(x), LOG_TYPE.ERROR);
            }
            return ret;
        }

        private bool ProcessObject(CCURERestEvent eventData, ref List<BaseData> eventXPEData, DbConnection conn = null, DbTransaction trans = null)
        {
            string sErr = "";
            Type eventType = null;
            JObject obj = JObject.Parse(eventData.dsoString);
            JArray changedProps = new JArray();
            // With no changed-property text the array stays empty, so the Personnel loop below
            // does nothing.
            if (!string.IsNullOrEmpty(eventData.changedPropsString))
            {
                changedProps = JArray.Parse(eventData.changedPropsString);
            }
            string objectId = obj["ObjectID"].ToString();
            string type = obj["ClassType"].ToString();
            string filter = "ObjectID = " + objectId;
            // Only the last dotted segment of the class type is used:
            // "SoftwareHouse.NextGen.Common.SecurityObjects.Personnel" becomes "Personnel".
            string[] classSplit = type.Split('.');
            type = classSplit[classSplit.GetUpperBound(0)];
            // eventType records which record type the mapper produced, for the deletion step at
            // the end. It stays null for unknown types and for PersonnelType when company mapping
            // is off, so no deletion is stamped in those cases.
            switch (type)
            {
                case "Personnel":
                    MapUser(obj, ref eventXPEData, null, ref sErr);
                    eventType = typeof(UserData);
                    if (m_bPullOccupancy)
                    {
                        //do it here and add as own event.
                        MapUserLastZoneFromSWEvent(changedProps, obj, ref eventXPEData);
                    }
                    // Each changed property is checked on its own, so one event can add both badge
                    // and picture records.
                    foreach (JObject changedProp in changedProps)
                    {
                        // When Disabled changes, all of the user's credentials are fetched and
                        // mapped again. Each one carries the new Disabled value as UserDisabled,
                        // so the badge records follow the user's state.
                        if (changedProp["_property"].ToString() == "Disabled")
                        {//now disable users.
                            List<BaseData> badgeObjects = new List<BaseData>();
                            var badges = ApiGenerator.ObjectCollector("Credential", null, ref sErr, false, "PersonnelID = " + objectId, m_lBadgeDisplayProperties);
                            if (badges == null)
                            {
                                // If the credential lookup fails, this property is skipped and the
                                // remaining changed properties for this user are still processed.
                                continue;
                            }
                            foreach (JObject badge in badges)
                            {
                                badge.Add("UserDisabled", changedProp["_newValue"].ToString());
                                MapBadge(badge, ref badgeObjects, conn, trans, true);
                            }
                            if (badgeObjects.Count > 0)
                            {
                                eventXPEData.AddRange(badgeObjects);
                            }
                        }
                        else if (changedProp["_property"].ToString() == "PrimaryPortrait")//if they changed a user picture
                        {
                            List<BaseData> picObj = new List<BaseData>();
                            // An empty new portrait value means the picture was removed. A
                            // PictureData record is emitted with the user's prefixed id and a UTC
                            // deletion time.
                            if (string.IsNullOrEmpty(changedProp["_newValue"].ToString()))
                            {
                                PictureData pic = new PictureData();
                                pic.external_id = GetExternalIDPrefix() + objectId;
                                pic.deleted_at = DateTime.Now.ToUniversalTime().ToString(ISO_8601_FORMAT);
                                picObj.Add(pic);
                            }
                            else
                            {
                                // Otherwise the user's primary image is looked up, limited to one
                                // result, and only that first match is mapped.
                                filter = "ParentClassType = 'SoftwareHouse.NextGen.Common.SecurityObjects.Personnel' AND Primary = 'true' AND ParentID = " + objectId;
                                var photoData = ApiGenerator.ObjectCollector("Images", 1, ref sErr, false, filter, m_lImageDisplayProperties);
                                if (photoData != null && photoData.Count > 0)
                                {
                                    JObject first = (JObject)photoData[0];
                                    MapPictureToUser(first, ref picObj);
                                }
                            }
                            if (picObj.Count > 0)
                            {
                                eventXPEData.AddRange(picObj);
                            }
                        }
                    }
                    break;
                case "Credential":
                    MapBadge(obj, ref eventXPEData, conn, trans, true);
                    eventType = typeof(BadgeData);
                    break;
                case "Clearance":
                    MapGroup(obj, ref eventXPEData);
                    eventType = typeof(GroupData);
                    break;
                case "TimeSpec":
                    MapTimezone(obj, ref eventXPEData);
                    eventType = typeof(TimezoneData);
                    break;
                case "TimeInterval":
                    MapTimeZoneInterval(obj, ref eventXPEData);
                    eventType = typeof(TimezoneIntervalData);
                    break;
                case "PersonnelClearancePair":
                    MapGroupUser(obj, ref eventXPEData, conn, trans);
                    eventType = typeof(GroupUserData);
                    break;
                case "PersonnelType":
                    // When company mapping is off, PersonnelType events are ignored and eventType
                    // stays null.
                    if (!m_bPersonnelTypeForCompany) break;
                    MapCompany(obj, ref eventXPEData);
                    eventType = typeof(CompanyData);
                    break;
                case "Images":
                    ///we need to see if his is a user picture that has changed, because if it is, we'll need to process it.
                    MapPictureToUser(obj, ref eventXPEData);
                    eventType = typeof(PictureData);
                    break;
                default:
                    RaiseLoggedEvent("Received software event for unrecognized type: " + type, LOG_TYPE.ERROR);
                    break;
            }
            //else we need to delete it from pro.
            if (eventData.NotificationType == "ObjectDeleted" && eventType != null)
            {
                // Deletion is stamped only on a record the mapper already put in the list for this
                // object ID; if the mapper added nothing, no delete is sent. The timestamp here
                // uses the same ISO 8601 format used for photo removals.
                BaseData obj1 = eventXPEData.Where(x => x.GetType() == eventType && x.external_id == (GetExternalIDPrefix() + objectId)).FirstOrDefault();
                if (obj1 == null && eventType == typeof(PictureData))
                {
                    // Picture records may carry the object id in external_data instead of
                    // external_id, so a second match is tried for pictures only.
                    obj1 = eventXPEData.Where(x => x.GetType() == eventType && x.external_data == (GetExternalIDPrefix() + objectId)).FirstOrDefault();
                }
                if (obj1 != null)
                {
                    obj1.deleted_at = DateTime.UtcNow.ToString(ISO_8601_FORMAT);
                }
            }
            return true;
        }

        public bool UpdateActivitiesList(ref List<BaseData> lstMainActivities, ref string sErr)
        {
            bool ret = false;
            List<string> Msgs = new List<string>();
            Msgs.Add("CardAdmitted");
            Msgs.Add("CardRejected");
            // Start time rules: a positive m_iHoursForJournal wins, for example 6 gives now minus
            // 6 hours. Otherwise the stored last sync time minus 10 seconds is used, so events at
            // the boundary are read again. With neither, the start is one day back.
            DateTime sdt = DateTime.UtcNow.AddDays(-1);
            if (m_iHoursForJournal > 0)
            {
                sdt = DateTime.UtcNow.AddHours(-m_iHoursForJournal);
            }
            else if (m_htSettings.ContainsKey("last_activity_sync"))
            {
                // A stored value that is not a valid date throws here; the exception reaches
                // UpdateActivities.
                DateTime dt = DateTime.Parse(m_htSettings["last_activity_sync"].ToString());
                // A stored DateTime.MinValue, which is written below when no pulled entry had
                // MessageUTC, falls back to the one-day window.
                if (dt > DateTime.MinValue)
                {
                    sdt = dt.AddSeconds(-10);
                }
                else
                {
                    sdt = DateTime.UtcNow.AddDays(-1);
                }
            }

            RaiseLoggedEvent("Pulling activity since " + sdt.ToString(ISO_8601_FORMAT), LOG_TYPE.VERBOSE);

            // Asks only for CardAdmitted and CardRejected messages on Personnel, newest first, and
            // takes one page of MAX_PAGES entries.
            var activities = ApiGenerator.FindInJournal(new JournalCriteria()
            {
                StartDateTime = sdt.ToString(),
                EndDateTime = DateTime.UtcNow.ToString(),
                ObjType = "Personnel",
                GUID = "",
                SortBy = "MessageUTC DESC",
                PageSize = MAX_PAGES,
                PageNumber = 1,
                MsgTypes = Msgs,
                PartitionID = 1
            }, ref sErr);
            // Success means only that the journal call returned something; a null result is then
            // treated as an empty list.
            if (activities != null)
            {
                ret = true;
            }

            // Tracks the latest MessageUTC seen, which becomes the next sync point; entries
            // without it leave it unchanged.
            DateTime LastPulledTime = new DateTime();
            foreach (JObject actv in activities ?? new JArray())
            {
                MapActivity(actv, ref lstMainActivities);
                if (actv != null && actv.ContainsKey("MessageUTC"))
                {
                    DateTime dt = DateTime.Parse(actv["MessageUTC"].ToString());
                    if (dt > LastPulledTime)
                    {
                        LastPulledTime = dt;
                    }
                }
            }
            // The sync time is saved and announced only when the list holds activities. An empty
            // pull keeps the old time.
            if (lstMainActivities.Count > 0)
            {
                RaiseActivitiesAdded(lstMainActivities);
                RaiseTableStateChangedFromDataManager("last_activity_sync", LastPulledTime.ToString());
                m_htSettings["last_activity_sync"] = LastPulledTime.ToString();
            }
            return ret;
        }

        public override bool UpdateActivities(object sender)
        {
            if (!m_bActivitiesFromDM)
            {
                base.RaiseLoggedEvent("Not pulling activities, change in sync options.", LOG_TYPE.WARNING);
                return false;
            }
            string sErr = "";
            // A session is started on every pull; if that fails, nothing is read and false is
            // returned.
            bool ret = BeginSession(ref sErr);
            if (!ret)
            {
                RaiseLoggedEvent("Unable to connect to CCURE due to error: " + sErr, LOG_TYPE.ERROR);
                return ret;
            }
            List<BaseData> lstMainActivities = new List<BaseData>();

            try
            {
                if (ret)
                {
                    ret = UpdateActivitiesList(ref lstMainActivities, ref sErr);
                }
            }
            catch (Exception y)
            {
                sErr = "Unable to update activities due to error: " + modGeneral.GetExceptionText(y);
            }
            if (!ret)
            {
                RaiseLoggedEvent("Unable to update activities due to error: " + sErr, LOG_TYPE.ERROR);
            }
            return ret;
        }
    }
}
