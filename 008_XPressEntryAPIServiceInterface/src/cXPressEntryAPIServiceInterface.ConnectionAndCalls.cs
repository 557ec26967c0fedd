/*
 * Connects the program to a remote service over a duplex net.tcp session, forwards its many
 * request methods to that session and turns the service's callbacks into .NET events. The nested
 * client class wraps the typed channel. The outer class holds one client at a time in m_oClient,
 * builds it in Connect and replaces or aborts it while holding m_oConnectLock.
 * CheckServiceConnection pings, reconnects on demand and reports status changes through
 * OnServiceStatusChanged, and StartRunningCheck repeats that every ten seconds. The forwarders use
 * m_oClient without checks, so a successful connection check must come first; Dispose stops the
 * repeat and aborts the session.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Runtime.InteropServices;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Security;
using System.Threading;
using System.Threading.Tasks;
using Ralvaria.Cancellation;
using Ralvaria.Models;
using Ralvaria.Utilities;
using LOG_TYPE = Ralvaria.Utilities.Logging.LOG_TYPE;
using LogEntry = Ralvaria.Utilities.Logging.LogEntry;
using XPressEntry;
using static Ralvaria.Models.modXPEModelDataTypes;
using static XPressEntry.modXPEDataTypes;

namespace XPressEntryAPIServiceInterface
{
        public partial class cXPressEntryAPIServiceInterface
        {
                private partial class XPressEntryAPIClient
                {
                        /// <summary>
                        /// Hands the callback context, binding and endpoint to the base client and
                        /// does nothing else. The InstanceContext carries the object that the
                        /// service calls back into. Connect makes that object the outer interface
                        /// instance, so service callbacks arrive at its explicit
                        /// IXPressEntryAPICallbacks methods.
                        /// </summary>
                        public XPressEntryAPIClient(InstanceContext callbackInstance, Binding binding, EndpointAddress address) : base(callbackInstance, binding, address)
                        {
                        }

                        /// <summary>
                        /// Reaches the service by casting Channel to IXPressEntryAPICommonAPIv2,
                        /// the contract that declares this call. mvd is ref, so the object sent in
                        /// the request is replaced by the one in the reply. The bool and sErr come
                        /// straight from the service.
                        /// </summary>
                        public bool GetMapViewSummary(ref MapViewSummaryData mvd, ref string sErr)
                        {
                                return ((IXPressEntryAPICommonAPIv2)Channel).GetMapViewSummary(ref mvd, ref sErr);
                        }

                        /// <summary>
                        /// Uses the same IXPressEntryAPICommonAPIv2 cast as GetMapViewSummary. It
                        /// returns the list the service sends for the given map view id without
                        /// changing it.
                        /// </summary>
                        public List<MapViewSummaryData> GetMapViewSummaries(int iMapViewID, ref string sErr)
                        {
                                return ((IXPressEntryAPICommonAPIv2)Channel).GetMapViewSummaries(iMapViewID, ref sErr);
                        }

                        /// <summary>
                        /// Sends the cDb argument to the service and returns nothing. With a void
                        /// result, the caller learns of a failure only through an exception from
                        /// the channel, for example when the session has faulted.
                        /// </summary>
                        public void EnableOrUpdateAlertQueueManager(cDb db)
                        {
                                Channel.EnableOrUpdateAlertQueueManager(db);
                        }

                        public void DataManagerActualSendActivitiesIfAvailable()
                        {
                                Channel.DataManagerActualSendActivitiesIfAvailable();
                        }

                        /// <summary>
                        /// The declared result type is BaseData, so a caller that needs the
                        /// concrete data class must cast it. The ApplicationDataTypes value and the
                        /// numeric id go to the service unchanged, and the service's error text
                        /// comes back in sErr.
                        /// </summary>
                        public BaseData GetDataObject(ApplicationDataTypes t, int iXPressEntryID, ref string sErr)
                        {
                                return Channel.GetDataObject(t, iXPressEntryID, ref sErr);
                        }

                        /// <summary>
                        /// Identifies the object by an external id string rather than by the
                        /// numeric id that GetDataObject takes. sErr is ref, so the service's error
                        /// text is written back into the caller's variable.
                        /// </summary>
                        public BaseData GetDataObjectByExternalID(ApplicationDataTypes t, string sExternalID, ref string sErr)
                        {
                                return Channel.GetDataObjectByExternalID(t, sExternalID, ref sErr);
                        }

                        /// <summary>
                        /// o is ref, so when the call returns the caller's variable points to the
                        /// object deserialized from the reply, not to the one passed in. Code that
                        /// kept the old reference sees none of the reply's values.
                        /// </summary>
                        public bool UpdateOrCreateDataObject(ref BaseData o, ref string sErr)
                        {
                                return Channel.UpdateOrCreateDataObject(ref o, ref sErr);
                        }

                        /// <summary>
                        /// Sends no filter or paging, so the size of the list depends only on the
                        /// service.
                        /// </summary>
                        public List<CompanyData> GetCompanies(ref string sErr)
                        {
                                return Channel.GetCompanies(ref sErr);
                        }

                        public List<GroupData> GetGroups(ref string sErr)
                        {
                                return Channel.GetGroups(ref sErr);
                        }

                        public List<GroupUserData> GetGroupUsers(ref string sErr)
                        {
                                return Channel.GetGroupUsers(ref sErr);
                        }

                        /// <summary>
                        /// serr is written back from the reply like the sErr of the neighbouring
                        /// methods. lstGroupIDs is serialized into the request, so changes the
                        /// service makes to it do not reach the caller's list.
                        /// </summary>
                        public List<UserData> GetUsersForGroups(List<int> lstGroupIDs, ref string serr)
                        {
                                return Channel.GetUsersForGroups(lstGroupIDs, ref serr);
                        }

                        /// <summary>
                        /// Like GetCompanies and GetGroups, it sends no filter and returns the
                        /// whole list from the reply.
                        /// </summary>
                        public List<ZoneData> GetZones(ref string sErr)
                        {
                                return Channel.GetZones(ref sErr);
                        }

                        /// <summary>
                        /// Returns a DataTable that the channel serializes whole, so the rows and
                        /// columns the service chooses for the event id arrive as they are.
                        /// </summary>
                        public DataTable ListEventActivities(int iEventID, ref string sErr)
                        {
                                return Channel.ListEventActivities(iEventID, ref sErr);
                        }

                        /// <summary>
                        /// Sends a list of ids in one request, where ListEventActivities sends a
                        /// single event id.
                        /// </summary>
                        public DataTable ListSpecificEventActivities(List<int> lst, ref string sErr)
                        {
                                return Channel.ListSpecificEventActivities(lst, ref sErr);
                        }

                        /// <summary>
                        /// sErr comes second and dtTo comes before dtFrom, and the forward keeps
                        /// that order. When the caller omits them, -1 for the user, company and
                        /// reader ids and false for both flags are filled in at the call site and
                        /// sent unchanged.
                        /// </summary>
                        public DataTable GetQuestionnaireHistory(List<int> lstActFormID, ref string sErr, DateTime dtTo, DateTime dtFrom, int iUserID = -1, int iCompanyID = -1, int iReaderID = -1, bool bAccessGrantedOnly = false, bool bShowDeleted = false)
                        {
                                return Channel.GetQuestionnaireHistory(lstActFormID, ref sErr, dtTo, dtFrom, iUserID, iCompanyID, iReaderID, bAccessGrantedOnly, bShowDeleted);
                        }

                        /// <summary>
                        /// Casts Channel to IXPressEntryCommonAPI, the contract that declares this
                        /// call, and sends it with no arguments.
                        /// </summary>
                        public void NewQuestionnaireActivity()
                        {
                                ((IXPressEntryCommonAPI)Channel).NewQuestionnaireActivity();
                        }

                        /// <summary>
                        /// conn defaults to null and is forwarded as given. fieldName and sWhere
                        /// reach the service as plain strings together with the Type argument.
                        /// </summary>
                        public int GetCount(Type t1, string fieldName, string sWhere, ref string sErr, DbConnection conn = null)
                        {
                                return Channel.GetCount(t1, fieldName, sWhere, ref sErr, conn);
                        }

                        /// <summary>
                        /// The three bool flags are forwarded as given, so the caller picks which
                        /// of the picture, thumbnail and tiny forms to request. Both id lists go in
                        /// the same request.
                        /// </summary>
                        public List<PictureData> GetPictures(List<int> lstUserIds, List<int> lstPictureIds, bool bPicture, bool bThumbnail, bool bTiny, ref string sErr)
                        {
                                return Channel.GetPictures(lstUserIds, lstPictureIds, bPicture, bThumbnail, bTiny, ref sErr);
                        }

                        /// <summary>
                        /// locationOut is ref, so after the call it holds the reader location
                        /// object from the reply. The bool and sErr report the service's outcome.
                        /// </summary>
                        public bool SaveReaderGPSLocation(int iReaderID, string sLocationLatLng, DateTime dtTimestamp, DbConnection conn, DbTransaction trans, ref ReaderLocationData locationOut, ref string sErr)
                        {
                                return Channel.SaveReaderGPSLocation(iReaderID, sLocationLatLng, dtTimestamp, conn, trans, ref locationOut, ref sErr);
                        }

                        /// <summary>
                        /// Returns the channel's Task without awaiting it. The
                        /// CancellationTokenProxy is handed to the service call and is not checked
                        /// in this method.
                        /// </summary>
                        public Task<BaseData> AsyncGetDataObject(ApplicationDataTypes XPEType, int iXPressEntryID, CancellationTokenProxy cancellationToken)
                        {
                                return Channel.AsyncGetDataObject(XPEType, iXPressEntryID, cancellationToken);
                        }

                        public int GetIDScanLicenseCount(ref string sErr)
                        {
                                return Channel.GetIDScanLicenseCount(ref sErr);
                        }

                        /// <summary>
                        /// Returns the reader list from the reply; GetAllReaders and
                        /// GetFilteredReaders below ask for other reader sets by their own calls.
                        /// </summary>
                        public List<ReaderData> GetAllHandhelds(ref string sErr)
                        {
                                return Channel.GetAllHandhelds(ref sErr);
                        }

                        public List<ReaderData> GetReadersForTreeview(ref string sErr)
                        {
                                return Channel.GetReadersForTreeview(ref sErr);
                        }

                        /// <summary>
                        /// Sends one panel id and returns the reader list from the reply unchanged.
                        /// </summary>
                        public List<ReaderData> GetExternalReadersForPanel(int iPanelID, ref string sErr)
                        {
                                return Channel.GetExternalReadersForPanel(iPanelID, ref sErr);
                        }

                        public List<DoorData> GetAllDoors(ref string sErr)
                        {
                                return Channel.GetAllDoors(ref sErr);
                        }

                        /// <summary>
                        /// Sends one bAcknowledge value with the whole list of alarm ids in a
                        /// single request and returns the service's bool.
                        /// </summary>
                        public bool UpdateAlarms(bool bAcknowledge, List<int> lstAlarmIDs)
                        {
                                return Channel.UpdateAlarms(bAcknowledge, lstAlarmIDs);
                        }

                        public LoggedInUserRoleData GetLoggedInRole()
                        {
                                return Channel.GetLoggedInRole();
                        }

                        public SettingsData GetSettingsData()
                        {
                                return Channel.GetSettingsData();
                        }

                        /// <summary>
                        /// sReaderName is ref, so the name in the service's reply overwrites the
                        /// caller's value. The int result is returned as the service gives it.
                        /// </summary>
                        public int FindOrCreateClientReader(string sComputerName, string sGuid, ref string sReaderName)
                        {
                                return Channel.FindOrCreateClientReader(sComputerName, sGuid, ref sReaderName);
                        }

                        /// <summary>
                        /// Sends one control message code, user id and text together with the whole
                        /// list of reader ids in a single request.
                        /// </summary>
                        public bool SendHandheldControlMessage(List<int> lstReaderIDs, int iControlMessage, int iUserID, string sMsg)
                        {
                                return Channel.SendHandheldControlMessage(lstReaderIDs, iControlMessage, iUserID, sMsg);
                        }

                        /// <summary>
                        /// Returns the DataTable from the reply for the user and badge ids, with
                        /// the service's error text in sErr.
                        /// </summary>
                        public DataTable GetBadgePrintingDatatable(int iUserID, int iBadgeID, ref string sErr)
                        {
                                return Channel.GetBadgePrintingDatatable(iUserID, iBadgeID, ref sErr);
                        }

                        /// <summary>
                        /// CheckServiceConnection calls this through m_oClient to prove a round
                        /// trip. When the channel cannot carry the call, it throws, and that
                        /// exception is what marks the connection as lost.
                        /// </summary>
                        public void SilentPing()
                        {
                                Channel.SilentPing();
                        }

                        /// <summary>
                        /// Returns the service's bool, with its error text in sErr; this method
                        /// does no retry or state change of its own.
                        /// </summary>
                        public bool StartServerAndClasses(ref string sErr)
                        {
                                return Channel.StartServerAndClasses(ref sErr);
                        }

                        /// <summary>
                        /// actRet is ref and is replaced by the activity object in the reply.
                        /// sMessage through sCompany sit between actRet and sErr, and sFullData
                        /// comes last, and the forward keeps that order.
                        /// </summary>
                        public bool EnterExitUser(int iUserID, string sUserName, int iBadgeID, string sBadgeNo, bool bAccessGranted, int iReaderID, int iDoorID, DateTime dtTimestamp, bool bEntryDirection, ref BadgeActivityData actRet, string sMessage, int iOccupants, string sDestination, string sCompany, ref string sErr, string sFullData)
                        {
                                return Channel.EnterExitUser(iUserID, sUserName, iBadgeID, sBadgeNo, bAccessGranted, iReaderID, iDoorID, dtTimestamp, bEntryDirection, ref actRet, sMessage, iOccupants, sDestination, sCompany, ref sErr, sFullData);
                        }

                        /// <summary>
                        /// [Optional, DefaultParameterValue] on a ref parameter lets callers in
                        /// languages that honour those attributes, such as Visual Basic, omit sErr.
                        /// C# callers still have to pass a ref variable.
                        /// </summary>
                        public List<AlertData> GetAlerts(int iLimit, int iOffset, [Optional, DefaultParameterValue("")] ref string sErr)
                        {
                                return Channel.GetAlerts(iLimit, iOffset, ref sErr);
                        }

                        /// <summary>
                        /// The SearchFilterData object is serialized into the request, and the
                        /// alarm list comes back from the reply.
                        /// </summary>
                        public List<AlarmActivityData> GetAlarms(SearchFilterData searchFilter, [Optional, DefaultParameterValue("")] ref string sErr)
                        {
                                return Channel.GetAlarms(searchFilter, ref sErr);
                        }

                        /// <summary>
                        /// bTotal is forwarded with the same kind of filter that GetAlarms takes,
                        /// and the int count comes from the service.
                        /// </summary>
                        public int GetAlarmsCount(bool bTotal, SearchFilterData searchFilter, [Optional, DefaultParameterValue("")] ref string sErr)
                        {
                                return Channel.GetAlarmsCount(bTotal, searchFilter, ref sErr);
                        }

                        /// <summary>
                        /// sErr and iBadgeId are both ref, so the badge id in the reply is written
                        /// back into the caller's variable. bDeleteBadge false and iBadgeId -1 are
                        /// the declared defaults for callers that can omit them.
                        /// </summary>
                        public bool SaveOrUpdateBadge(BadgeData badgeData, [Optional, DefaultParameterValue("")] ref string sErr, [Optional, DefaultParameterValue(false)] bool bDeleteBadge, [Optional, DefaultParameterValue(-1)] ref int iBadgeId)
                        {
                                return Channel.SaveOrUpdateBadge(badgeData, ref sErr, bDeleteBadge, ref iBadgeId);
                        }

                        /// <summary>
                        /// Both parameters have C# defaults that are filled in at the call site, so
                        /// UpdateAlerts() sends true and -1. What -1 selects is decided by the
                        /// service.
                        /// </summary>
                        public bool UpdateAlerts(bool bAcknowledge = true, int iID = -1)
                        {
                                return Channel.UpdateAlerts(bAcknowledge, iID);
                        }

                        /// <summary>
                        /// Returns the Stream from the service's reply to the caller. Nothing here
                        /// reads from it or closes it.
                        /// </summary>
                        public System.IO.Stream HTTPServerSSLPostOrGet(string sURL)
                        {
                                return Channel.HTTPServerSSLPostOrGet(sURL);
                        }

                        /// <summary>
                        /// Returns the byte array from the reply as it is, with no check on its
                        /// length or content.
                        /// </summary>
                        public byte[] GetBody()
                        {
                                return Channel.GetBody();
                        }

                        /// <summary>
                        /// Forwards the occupancy record together with conn and trans, and sErr
                        /// carries the service's message back.
                        /// </summary>
                        public bool SaveUserOccupancy(UserLastZoneData ulz, DbConnection conn, DbTransaction trans, [Optional, DefaultParameterValue("")] ref string sErr)
                        {
                                return Channel.SaveUserOccupancy(ulz, conn, trans, ref sErr);
                        }

                        /// <summary>
                        /// sUnixTimeStamp travels as a string, not as a DateTime, and no conversion
                        /// happens here. sFullData defaults to empty for callers that can omit it.
                        /// </summary>
                        public bool SaveVerifyActivity(string sBadgeNo, int iUserID, bool bAccessGranted, int iReaderID, string sUnixTimeStamp, int iZoneID, string sNotes, DbConnection conn, DbTransaction trans, [Optional, DefaultParameterValue("")] ref string sErr, [Optional, DefaultParameterValue("")] string sFullData)
                        {
                                return Channel.SaveVerifyActivity(sBadgeNo, iUserID, bAccessGranted, iReaderID, sUnixTimeStamp, iZoneID, sNotes, conn, trans, ref sErr, sFullData);
                        }

                        public void UpdateSplashStatus(string sMsg)
                        {
                                Channel.UpdateSplashStatus(sMsg);
                        }

                        public void UpdateCachedVersionsResponse()
                        {
                                Channel.UpdateCachedVersionsResponse();
                        }

                        public void RunStartupImportIfRequired()
                        {
                                Channel.RunStartupImportIfRequired();
                        }

                        /// <summary>
                        /// Returns the service's bool and error text. The void CancelMuster(int)
                        /// overload further down sends the same site id with neither.
                        /// </summary>
                        public bool CancelMuster(int iMusterSiteID, ref string sErr)
                        {
                                return Channel.CancelMuster(iMusterSiteID, ref sErr);
                        }

                        /// <summary>
                        /// This overload returns a bool and sErr. The void overload below instead
                        /// takes iExistingMusterID by ref, plus an optional connection and
                        /// transaction.
                        /// </summary>
                        public bool FinishMuster(int iMusterSiteID, int iExistingMusterID, string sMusterName, string sMusterDescription, bool bExisting, ref string sErr)
                        {
                                return Channel.FinishMuster(iMusterSiteID, iExistingMusterID, sMusterName, sMusterDescription, bExisting, ref sErr);
                        }

                        public void MusterFinishedByHTTPServer(int iMusterID)
                        {
                                Channel.MusterFinishedByHTTPServer(iMusterID);
                        }

                        public bool ResetMuster(int iMusterSiteID, ref string sErr)
                        {
                                return Channel.ResetMuster(iMusterSiteID, ref sErr);
                        }

                        /// <summary>
                        /// Sends the whole list of muster activities in one request and gets back a
                        /// single bool for the call.
                        /// </summary>
                        public bool MusterUsers(List<MusterActivityData> lMusterActivities, ref string sErr)
                        {
                                return Channel.MusterUsers(lMusterActivities, ref sErr);
                        }

                        /// <summary>
                        /// Seven parameters besides sErr and iInsertedActivityID are ref: door,
                        /// user, direction, description, GPS location, full data and the alarm
                        /// object. Each of them comes back from the reply into the caller's
                        /// variables. iInsertedActivityID defaults to -1 for callers that can omit
                        /// it.
                        /// </summary>
                        public bool SaveAlarmActivity(AlarmType iAlarmType, AlarmSourceType iAlarmSourceType, string sSource, int iReaderID, ref int iDoorID, ref int iUserID, ref int iEnterExit, string sTimestamp, ref string sDescription, ref string sGpsLocation, ref string sFullData, ref AlarmActivityData alarmAct, DbConnection conn, DbTransaction trans, ref string sErr, [Optional, DefaultParameterValue(-1)] ref int iInsertedActivityID)
                        {
                                return Channel.SaveAlarmActivity(iAlarmType, iAlarmSourceType, sSource, iReaderID, ref iDoorID, ref iUserID, ref iEnterExit, sTimestamp, ref sDescription, ref sGpsLocation, ref sFullData, ref alarmAct, conn, trans, ref sErr, ref iInsertedActivityID);
                        }

                        public void SettingsUpdated(cSettingsVariables proSettings)
                        {
                                Channel.SettingsUpdated(proSettings);
                        }

                        /// <summary>
                        /// LOG_TYPE is the alias declared in the usings for the logging type. The
                        /// Guid, text and level go to the service unchanged.
                        /// </summary>
                        public void DataManagerLoggedEvent2(Guid DMGuid, string sEvent, LOG_TYPE lvl)
                        {
                                Channel.DataManagerLoggedEvent2(DMGuid, sEvent, lvl);
                        }

                        public void LetsEncryptLoggedEventService(string sEvent, LOG_TYPE lvl)
                        {
                                Channel.LetsEncryptLoggedEventService(sEvent, lvl);
                        }

                        /// <summary>
                        /// Sends the message list to the service unchanged in one request.
                        /// </summary>
                        public void TwilioXPressEntryMessageHandler(List<Twilio.SMSMessage> lst)
                        {
                                Channel.TwilioXPressEntryMessageHandler(lst);
                        }

                        /// <summary>
                        /// Forwards the site id, filter text and limit unchanged. Unlike GetUsers,
                        /// it sends no offset.
                        /// </summary>
                        public List<UserData> GetMissingMusterUsers(int iMusterSiteID, string sFilter, int iLimit, ref string sErr)
                        {
                                return Channel.GetMissingMusterUsers(iMusterSiteID, sFilter, iLimit, ref sErr);
                        }

                        /// <summary>
                        /// sWhere defaults to empty, iRecordLimit to 200 and bShowImages to false.
                        /// C# fills these in at the call site before the request is built.
                        /// </summary>
                        public DataTable GetMusterActivity(DateTime dMoreRecentThan, int iMusterSite, string sWhere = "", int iRecordLimit = 200, bool bShowImages = false)
                        {
                                return Channel.GetMusterActivity(dMoreRecentThan, iMusterSite, sWhere, iRecordLimit, bShowImages);
                        }

                        public List<MusterActivityData> GetScannedMusterUsers(int iMusterSiteID, string sFilter, int iLimit, ref string sErr)
                        {
                                return Channel.GetScannedMusterUsers(iMusterSiteID, sFilter, iLimit, ref sErr);
                        }

                        /// <summary>
                        /// iExistingMusterID is ref, so the id in the reply replaces the caller's
                        /// value. conn and trans default to null and are forwarded as given.
                        /// </summary>
                        public void FinishMuster(int iMusterSiteID, string sName, string sDesc, bool bExisting, ref int iExistingMusterID, DbConnection conn = null, DbTransaction trans = null)
                        {
                                Channel.FinishMuster(iMusterSiteID, sName, sDesc, bExisting, ref iExistingMusterID, conn, trans);
                        }

                        public void CancelMuster(int iMusterSiteID)
                        {
                                Channel.CancelMuster(iMusterSiteID);
                        }

                        public int GetScannedCount(int iMusterSiteID)
                        {
                                return Channel.GetScannedCount(iMusterSiteID);
                        }

                        public int GetUnscannedCount(int iMusterSiteID)
                        {
                                return Channel.GetUnscannedCount(iMusterSiteID);
                        }

                        /// <summary>
                        /// Returns both counts in one round trip through the two ref ints, where
                        /// GetScannedCount and GetUnscannedCount take one call each.
                        /// </summary>
                        public bool GetMusterCounts(int iMusterSiteID, ref int iScannedCount, ref int iMissingCount, ref string sErr)
                        {
                                return Channel.GetMusterCounts(iMusterSiteID, ref iScannedCount, ref iMissingCount, ref sErr);
                        }

                        /// <summary>
                        /// Every parameter is passed by position in its declared order. Adding or
                        /// moving a parameter therefore means changing this signature, the channel
                        /// call and the outer forwarder together. iUserID, sErr, iBadgeID and
                        /// iAlternateBadgeID are ref and come back from the reply.
                        /// </summary>
                        public bool CreateOrUpdateGuestUser(bool bNewRecord, ref int iUserID, string sFirst, string sLast, string sMiddle, string sRoleID, string sGroupID, string sCompanyID, string sBadgeNo, string sAlternateBadgeNo, string sEmployeeNo, string sB64Pic, string sIDImage, ref string sErr, string salutation, string gender, string title, string email, string address1, string address2, string city, string state, string zip, string telephone1, string telephone2, string badge_type, string company_name, string raw_scan, string TemplateType, string FP1Template, string FP2Template, string FP1Image, string FP2Image, bool is_visitor, int host_id, string sStartDate, string sEndDate, bool nda_signed, [Optional, DefaultParameterValue(null)] DbConnection conn, [Optional, DefaultParameterValue(null)] DbTransaction trans, [Optional, DefaultParameterValue(-1)] ref int iBadgeID, [Optional, DefaultParameterValue(-1)] ref int iAlternateBadgeID)
                        {
                                return Channel.CreateOrUpdateGuestUser(bNewRecord, ref iUserID, sFirst, sLast, sMiddle, sRoleID, sGroupID, sCompanyID, sBadgeNo, sAlternateBadgeNo, sEmployeeNo, sB64Pic, sIDImage, ref sErr, salutation, gender, title, email, address1, address2, city, state, zip, telephone1, telephone2, badge_type, company_name, raw_scan, TemplateType, FP1Template, FP2Template, FP1Image, FP2Image, is_visitor, host_id, sStartDate, sEndDate, nda_signed, conn, trans, ref iBadgeID, ref iAlternateBadgeID);
                        }

                        /// <summary>
                        /// The filter text, limit, offset and order string are forwarded unchanged.
                        /// The result is a list of BaseData that callers cast to the class matching
                        /// the requested type.
                        /// </summary>
                        public List<BaseData> FindDataObjects(ApplicationDataTypes tName, string sFilters, int iLimit, int iOffset, string sOrder, ref string sErr)
                        {
                                return Channel.FindDataObjects(tName, sFilters, iLimit, iOffset, sOrder, ref sErr);
                        }

                        /// <summary>
                        /// Sends both the type and the object, and the bool and sErr come from the
                        /// service.
                        /// </summary>
                        public bool RestoreDataObject(ApplicationDataTypes XPEType, BaseData bd, ref string sErr)
                        {
                                return Channel.RestoreDataObject(XPEType, bd, ref sErr);
                        }

                        public List<MusterSiteData> GetMusterSites(ref string sErr)
                        {
                                return Channel.GetMusterSites(ref sErr);
                        }

                        public void DownloadSMSDataNow()
                        {
                                Channel.DownloadSMSDataNow();
                        }

                        /// <summary>
                        /// Deletes by a single event id; DeleteEventActivities below takes a list
                        /// of activity ids instead.
                        /// </summary>
                        public bool DeleteEvent(int iEventID, ref string sErr)
                        {
                                return Channel.DeleteEvent(iEventID, ref sErr);
                        }

                        public bool DeleteEventActivities(List<int> lstActivityIDs, ref string sErr)
                        {
                                return Channel.DeleteEventActivities(lstActivityIDs, ref sErr);
                        }

                        /// <summary>
                        /// Forwards the two flags unchanged together with the search text.
                        /// </summary>
                        public List<EventData> ListEvents(string sSearchVal, bool bIncludeArchived, bool bOnlyUpcomingEvents, ref string sErr)
                        {
                                return Channel.ListEvents(sSearchVal, bIncludeArchived, bOnlyUpcomingEvents, ref sErr);
                        }

                        public EventData LoadEvent(int iEventID, ref string sErr)
                        {
                                return Channel.LoadEvent(iEventID, ref sErr);
                        }

                        /// <summary>
                        /// ev is ref, so afterwards the caller's variable holds the event from the
                        /// reply, not the object it passed in.
                        /// </summary>
                        public bool SaveEvent(ref EventData ev, ref string sErr)
                        {
                                return Channel.SaveEvent(ref ev, ref sErr);
                        }

                        /// <summary>
                        /// Returns the channel's Task&lt;bool&gt; without awaiting it. The call has
                        /// no parameters and no error text, so a failure shows only through the
                        /// task or an exception.
                        /// </summary>
                        public Task<bool> CheckAndRenewLetsEncryptCertificate()
                        {
                                return Channel.CheckAndRenewLetsEncryptCertificate();
                        }

                        /// <summary>
                        /// Identifies the object by an external id string; DeleteDataObject below
                        /// uses the numeric id.
                        /// </summary>
                        public bool DeleteDataObjectByExternal(ApplicationDataTypes tName, string sExternalID, ref string sErr)
                        {
                                return Channel.DeleteDataObjectByExternal(tName, sExternalID, ref sErr);
                        }

                        public bool DeleteDataObject(ApplicationDataTypes tName, int iXPressEntryID, ref string sErr)
                        {
                                return Channel.DeleteDataObject(tName, iXPressEntryID, ref sErr);
                        }

                        /// <summary>
                        /// dataObj is ref, so the object sent in and the one written back from the
                        /// reply can differ. The two bool flags are forwarded as given.
                        /// </summary>
                        public bool GetDataObjectAndDepedencies(ApplicationDataTypes XPEType, bool bGetDeleted, bool bGetDeletedDependencies, ref BaseData dataObj, ref string sErr)
                        {
                                return Channel.GetDataObjectAndDepedencies(XPEType, bGetDeleted, bGetDeletedDependencies, ref dataObj, ref sErr);
                        }

                        /// <summary>
                        /// Asynchronous form of FindDataObjects: the results come as the task's
                        /// result, and a CancellationTokenProxy replaces the ref error text.
                        /// </summary>
                        public Task<List<BaseData>> AsyncFindDataObjects(ApplicationDataTypes tName, string sFilters, int iLimit, int iOffset, string sOrder, CancellationTokenProxy cancellationToken)
                        {
                                return Channel.AsyncFindDataObjects(tName, sFilters, iLimit, iOffset, sOrder, cancellationToken);
                        }

                        public Task<int> AsyncGetDataObjectCount(ApplicationDataTypes tName, string sField, string sFilters, CancellationTokenProxy cancellationToken)
                        {
                                return Channel.AsyncGetDataObjectCount(tName, sField, sFilters, cancellationToken);
                        }

                        /// <summary>
                        /// Unlike the synchronous GetDataObjectAndDepedencies, the record id goes
                        /// in as iRecordID and the object comes back as the task's result rather
                        /// than through a ref parameter.
                        /// </summary>
                        public Task<BaseData> AsyncGetDataObjectAndDepedencies(ApplicationDataTypes XPEType, bool bGetDeleted, bool bGetDeletedDependencies, int iRecordID, CancellationTokenProxy cancellationToken)
                        {
                                return Channel.AsyncGetDataObjectAndDepedencies(XPEType, bGetDeleted, bGetDeletedDependencies, iRecordID, cancellationToken);
                        }

                        /// <summary>
                        /// Forwards both flags unchanged. sErr carries the same optional-ref
                        /// attributes as GetAlerts.
                        /// </summary>
                        public List<ReaderData> GetFilteredReaders(bool bRFIDOnly, bool bEnabledOnly, [Optional, DefaultParameterValue("")] ref string sErr)
                        {
                                return Channel.GetFilteredReaders(bRFIDOnly, bEnabledOnly, ref sErr);
                        }

                        public List<BadgeData> GetBadges(int iLimit, int iOffset, int iID, [Optional, DefaultParameterValue("")] ref string sErr)
                        {
                                return Channel.GetBadges(iLimit, iOffset, iID, ref sErr);
                        }

                        public int GetZoneOccupantCount(int iZoneID)
                        {
                                return Channel.GetZoneOccupantCount(iZoneID);
                        }

                        /// <summary>
                        /// Takes several zone ids in one list, where GetZoneOccupantCount asks
                        /// about a single zone.
                        /// </summary>
                        public List<UserData> GetZoneOccupants(List<int> lstZoneIDs, string sFilter, int iLimit, ref string sErr)
                        {
                                return Channel.GetZoneOccupants(lstZoneIDs, sFilter, iLimit, ref sErr);
                        }

                        /// <summary>
                        /// iTotalAvailable is ref and comes back from the reply along with the
                        /// returned list. iID -1, an empty filter and bLoadUDFs false are the
                        /// declared defaults.
                        /// </summary>
                        public List<UserData> GetUsers(int iLimit, int iOffset, [Optional, DefaultParameterValue(-1)] int iID, [Optional, DefaultParameterValue("")] ref string sErr, [Optional, DefaultParameterValue("")] string sFilter, [Optional, DefaultParameterValue(-1)] ref int iTotalAvailable, [Optional, DefaultParameterValue(false)] bool bLoadUDFs)
                        {
                                return Channel.GetUsers(iLimit, iOffset, iID, ref sErr, sFilter, ref iTotalAvailable, bLoadUDFs);
                        }

                        /// <summary>
                        /// iPage and iTotalAvailable are both ref, so the reply can change the
                        /// caller's page number and total between successive calls. iLImit is
                        /// forwarded as given.
                        /// </summary>
                        public List<UserData> GetUsersWithIncrement(int iUserID, int iLImit, ref int iPage, string sFilter, ref int iTotalAvailable, [Optional, DefaultParameterValue("")] ref string sErr)
                        {
                                return Channel.GetUsersWithIncrement(iUserID, iLImit, ref iPage, sFilter, ref iTotalAvailable, ref sErr);
                        }

                        /// <summary>
                        /// lUDFs defaults to null and is forwarded as given.
                        /// </summary>
                        public DataTable GetBadgeActivityDataTable(int iLimit, int iOffset, [Optional, DefaultParameterValue("")] ref string sErr, [Optional, DefaultParameterValue(null)] List<UDFData> lUDFs)
                        {
                                return Channel.GetBadgeActivityDataTable(iLimit, iOffset, ref sErr, lUDFs);
                        }

                        public List<ActivityData> GetBadgeActivity(int iLimit, int iOffset, [Optional, DefaultParameterValue("")] ref string sErr)
                        {
                                return Channel.GetBadgeActivity(iLimit, iOffset, ref sErr);
                        }

                        public void RFIDMessage(LOG_TYPE lvl, string sMsg, string sIPAndPort, int iRFIDType, int iReaderID)
                        {
                                Channel.RFIDMessage(lvl, sMsg, sIPAndPort, iRFIDType, iReaderID);
                        }

                        /// <summary>
                        /// Sends the list of event strings together with the client name in one
                        /// request.
                        /// </summary>
                        public void AddToActivityQueue(List<string> lsEvents, string sClient)
                        {
                                Channel.AddToActivityQueue(lsEvents, sClient);
                        }

                        /// <summary>
                        /// Connect sends m_sAppName through this call right after Open, so each new
                        /// session makes the call once.
                        /// </summary>
                        public void SubscribeClient(string sName)
                        {
                                Channel.SubscribeClient(sName);
                        }

                        /// <summary>
                        /// CloseClient and Dispose end the session with Abort and do not send this
                        /// call.
                        /// </summary>
                        public void UnsubscribeClient()
                        {
                                Channel.UnsubscribeClient();
                        }

                        public void XPESettingsUpdated(cSettingsVariables proSettings)
                        {
                                Channel.XPESettingsUpdated(proSettings);
                        }

                        public void ServerActivityData(List<ActivityData> lActivityData)
                        {
                                Channel.ServerActivityData(lActivityData);
                        }

                        public void XPEUDFsUpdated(List<UDFData> lUDFs)
                        {
                                Channel.XPEUDFsUpdated(lUDFs);
                        }

                        /// <summary>
                        /// Sends the filter text to the service. The reverse direction arrives at
                        /// the outer class's explicit OnUserHistoryClicked callback.
                        /// </summary>
                        public void UsersHistoryClicked(string sfilter)
                        {
                                Channel.UsersHistoryClicked(sfilter);
                        }

                        /// <summary>
                        /// Sends the text to the service. The reverse direction arrives at the
                        /// outer explicit OnShowErrorMessage callback, which raises the event of
                        /// that name.
                        /// </summary>
                        public void ShowErrorMessage(string smsg)
                        {
                                Channel.ShowErrorMessage(smsg);
                        }

                        public List<ReaderData> GetConnectedReaderStreams()
                        {
                                return Channel.GetConnectedReaderStreams();
                        }

                        /// <summary>
                        /// Sends the reader to the service. The matching service-to-client call
                        /// arrives at the outer ReaderStreamDisconnected callback, which raises
                        /// OnReaderStreamDisconnected.
                        /// </summary>
                        public void ReaderStreamDisconnected(ReaderData rData)
                        {
                                Channel.ReaderStreamDisconnected(rData);
                        }

                        public void ReaderDoorChanged(ReaderData r)
                        {
                                Channel.ReaderDoorChanged(r);
                        }

                        public void ReaderChanged(ReaderData r)
                        {
                                Channel.ReaderChanged(r);
                        }

                        public void ReaderSetupOccurred(ReaderData rdr)
                        {
                                Channel.ReaderSetupOccurred(rdr);
                        }

                        public void HandheldSetupNumberDevicesChanged(int iCount)
                        {
                                Channel.HandheldSetupNumberDevicesChanged(iCount);
                        }

                        /// <summary>
                        /// Sends the sync status. The service-to-client direction arrives at the
                        /// outer SyncStatusChange callback and raises OnSyncStatusChange.
                        /// </summary>
                        public void SyncStatusChange(Guid DMGuid, SyncType st, bool bRunning, bool bupdatedone)
                        {
                                Channel.SyncStatusChange(DMGuid, st, bRunning, bupdatedone);
                        }

                        /// <summary>
                        /// The Hashtable's entries are serialized with the request, so they must be
                        /// of types that the channel's serializer can handle, or the call throws.
                        /// </summary>
                        public void DataUpdatedFromDataManagerOrImport(Hashtable ht)
                        {
                                Channel.DataUpdatedFromDataManagerOrImport(ht);
                        }

                        /// <summary>
                        /// Sends the settings object to the service. The outer SettingsSaved
                        /// callback handles the same data coming the other way.
                        /// </summary>
                        public void SettingsSaved(cSettingsVariables settings)
                        {
                                Channel.SettingsSaved(settings);
                        }

                        public void UDFsUpdated(List<UDFData> lUDFs)
                        {
                                Channel.UDFsUpdated(lUDFs);
                        }

                        public void ClearHTTPServiceCache()
                        {
                                Channel.ClearHTTPServiceCache();
                        }

                        public void DumpHTTPServiceCache(string sTable)
                        {
                                Channel.DumpHTTPServiceCache(sTable);
                        }

                        public void SetDebugHTTPCacheForTable(string sTable, int iLevel, bool bEnabled)
                        {
                                // Forwards iLevel and bEnabled unchanged with the table name.
                                Channel.SetDebugHTTPCacheForTable(sTable, iLevel, bEnabled);
                        }

                        public void DataObjectsUpdated(List<BaseData> lst)
                        {
                                Channel.DataObjectsUpdated(lst);
                        }

                        public void UserLastZoneHasChanged(List<UserLastZoneData> lst)
                        {
                                Channel.UserLastZoneHasChanged(lst);
                        }

                        /// <summary>
                        /// Sends the alerts and the queue count. The same pair arriving from the
                        /// service comes in through the outer AlertEvents callback and raises
                        /// OnAlertEvents.
                        /// </summary>
                        public void AlertEvents(List<AlertData> lstAlerts, int iQueueCount)
                        {
                                Channel.AlertEvents(lstAlerts, iQueueCount);
                        }

                        /// <summary>
                        /// Sends the site, both zone ids, the time, the user and badge details and
                        /// the reader id in declared order. sErr carries the service's message
                        /// back.
                        /// </summary>
                        public bool MusterUser(int iMusterSiteID, int iStartZoneID, int iMusterZoneID, DateTime dtTime, int iUserID, string sUsername, int iBadgeID, string sBadgeNo, int iReaderID, ref string sErr)
                        {
                                return Channel.MusterUser(iMusterSiteID, iStartZoneID, iMusterZoneID, dtTime, iUserID, sUsername, iBadgeID, sBadgeNo, iReaderID, ref sErr);
                        }

                        /// <summary>
                        /// Synchronous counterpart of AsyncGetDataObjectCount, with the error text
                        /// in sErr instead of a task.
                        /// </summary>
                        public int GetDataObjectCount(ApplicationDataTypes tName, string sField, string sFilters, ref string sErr)
                        {
                                return Channel.GetDataObjectCount(tName, sField, sFilters, ref sErr);
                        }

                        /// <summary>
                        /// sIP is ref, so the address in the reply is written back to the caller.
                        /// The int state is returned as the service gives it.
                        /// </summary>
                        public int RFID_GetReaderState(int iReaderID, ref string sIP)
                        {
                                return Channel.RFID_GetReaderState(iReaderID, ref sIP);
                        }

                        public void RFID_NotifyReadersDisconnect(int iReaderID)
                        {
                                Channel.RFID_NotifyReadersDisconnect(iReaderID);
                        }

                        public void RFID_NotifyReadersRemoval(int iReaderID)
                        {
                                Channel.RFID_NotifyReadersRemoval(iReaderID);
                        }

                        /// <summary>
                        /// Both lists default to null and are forwarded as given, so a caller can
                        /// send only the badge list, only the string list, or both.
                        /// </summary>
                        public void RFID_NotifyReadersToUpdatePersonel(List<BadgeData> lsBadgeNo = null, List<string> lsBadgesToDelete = null)
                        {
                                Channel.RFID_NotifyReadersToUpdatePersonel(lsBadgeNo, lsBadgesToDelete);
                        }

                        public void RFID_NotifyReadersToDeleteActivities(int iReaderId)
                        {
                                Channel.RFID_NotifyReadersToDeleteActivities(iReaderId);
                        }

                        /// <summary>
                        /// iReaderID defaults to -1 and is sent as it is. The service decides what
                        /// that value selects.
                        /// </summary>
                        public void RFID_UpdateOrCreateReaderThreadsFromDatabase(int iReaderID = -1)
                        {
                                Channel.RFID_UpdateOrCreateReaderThreadsFromDatabase(iReaderID);
                        }

                        /// <summary>
                        /// Forwards bOpenGate, the antenna id and iSeconds unchanged. No range
                        /// check is made on iSeconds on this side.
                        /// </summary>
                        public void RFID_NotifyReaderActuateRelay(bool bOpenGate, int iReaderID, int iAntennaId, int iSeconds)
                        {
                                Channel.RFID_NotifyReaderActuateRelay(bOpenGate, iReaderID, iAntennaId, iSeconds);
                        }

                        public void RFID_NotifyReaderToRestoreFactoryDefaults(int iReaderID)
                        {
                                Channel.RFID_NotifyReaderToRestoreFactoryDefaults(iReaderID);
                        }

                        public void DataManagerRestartAll()
                        {
                                Channel.DataManagerRestartAll();
                        }

                        public void RunActivityAndLogPurge(int iAge = -1, int iSize = -1)
                        {
                                Channel.RunActivityAndLogPurge(iAge, iSize);
                        }

                        public void DataManagerSettingsUpdated(Guid DMGuid, Hashtable htSettings)
                        {
                                Channel.DataManagerSettingsUpdated(DMGuid, htSettings);
                        }

                        public void DataManagerTableStateChanged(Guid DMGuid, string sKey, string sValue)
                        {
                                Channel.DataManagerTableStateChanged(DMGuid, sKey, sValue);
                        }

                        public void DataManagerRunSync(Guid DMGuid, SyncType st)
                        {
                                Channel.DataManagerRunSync(DMGuid, st);
                        }

                        /// <summary>
                        /// Unlike the void DataManagerRunSync, this returns the service's bool for
                        /// the same Guid and sync type.
                        /// </summary>
                        public bool DataManagerRunSyncNow(Guid DMGuid, SyncType st)
                        {
                                return Channel.DataManagerRunSyncNow(DMGuid, st);
                        }

                        /// <summary>
                        /// The user id travels as a string here, while most calls take it as an
                        /// int.
                        /// </summary>
                        public bool IsBadgeNumberInUse(string sBadge, string sUserID, ref string sErr)
                        {
                                return Channel.IsBadgeNumberInUse(sBadge, sUserID, ref sErr);
                        }

                        public bool DeleteBadge(int iID, [Optional, DefaultParameterValue("")] ref string sErr)
                        {
                                return Channel.DeleteBadge(iID, ref sErr);
                        }

                        public List<ReaderData> GetAllReaders(ref string sErr)
                        {
                                return Channel.GetAllReaders(ref sErr);
                        }

                        /// <summary>
                        /// sErr comes first and iReaderID second, with a default of -1, which is
                        /// the reverse of the usual order.
                        /// </summary>
                        public int GetIDScanReaderCount(ref string sErr, int iReaderID = -1)
                        {
                                return Channel.GetIDScanReaderCount(ref sErr, iReaderID);
                        }

                        public string GetIDScanLicense(ref string sErr)
                        {
                                return Channel.GetIDScanLicense(ref sErr);
                        }

                        public string GetIDScanMRZLicense(ref string sErr)
                        {
                                return Channel.GetIDScanMRZLicense(ref sErr);
                        }

                        private IXPressEntryAPI.OnSyncStatusChangeEventHandler OnSyncStatusChangeEvent;
                        private IXPressEntryAPI.OnAlertEventsEventHandler OnAlertEventsEvent;
                        private IXPressEntryAPI.OnDataManagerLoggedEventEventHandler OnDataManagerLoggedEventEvent;
                        private IXPressEntryAPI.OnLetsEncryptLoggedEventEventHandler OnLetsEncryptLoggedEventEvent;
                        private IXPressEntryAPI.OnZoneOccupanciesChangedEventHandler OnZoneOccupanciesChangedEvent;
                        private IXPressEntryAPI.OnUserZoneChangedEventHandler OnUserZoneChangedEvent;
                        private IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImportEventHandler OnDataUpdatedFromDataManagerOrImportEvent;
                        private IXPressEntryAPI.OnMessageToClientsEventHandler OnMessageToClientsEvent;
                        private IXPressEntryAPI.OnReaderChangedEventHandler OnReaderChangedEvent;
                        private IXPressEntryAPI.OnReaderSetupOccurredEventHandler OnReaderSetupOccurredEvent;
                        private IXPressEntryAPI.OnHandheldSetupNumberDevicesChangedEventHandler OnHandheldSetupNumberDevicesChangedEvent;
                        private IXPressEntryAPI.OnReaderDoorChangedEventHandler OnReaderDoorChangedEvent;
                        private IXPressEntryAPI.OnReaderStreamConnectedEventHandler OnReaderStreamConnectedEvent;

                        public event IXPressEntryAPI.OnReaderStatusChangedEventHandler OnReaderStatusChanged;
                        public event IXPressEntryAPI.OnReaderStreamDisconnectedEventHandler OnReaderStreamDisconnected;
                        public event IXPressEntryAPI.OnServerLogActivityEventHandler OnServerLogActivity;
                        public event IXPressEntryAPI.OnServiceStatusChangedEventHandler OnServiceStatusChanged;
                        public event IXPressEntryAPI.OnUpdateUIActuateRelayEventHandler OnUpdateUIActuateRelay;
                        public event IXPressEntryAPI.OnUpdateUiFromFreedomBoardUpdatedEventHandler OnUpdateUiFromFreedomBoardUpdated;
                        public event IXPressEntryAPI.OnUpdateUIFromRFIDReaderChangesEventHandler OnUpdateUIFromRFIDReaderChanges;
                        public event IXPressEntryAPI.OnEventModifiedEventHandler OnEventModified;
                        public event IXPressEntryAPI.OnRFIDMessageEventHandler OnRFIDMessage;
                        public event IXPressEntryAPI.OnSettingsSavedEventHandler OnSettingsSaved;
                        public event IXPressEntryAPI.OnUDFsUpdatedEventHandler OnUDFsUpdated;
                        public event IXPressEntryAPI.OnUserHistoryClickedEventHandler OnUserHistoryClicked;
                        public event IXPressEntryAPI.OnShowErrorMessageEventHandler OnShowErrorMessage;

                        /// <summary>
                        /// Backing delegate for the nested client's explicit
                        /// NewQuestionnaireActivity event.
                        /// </summary>
                        private IXPressEntryAPI.NewQuestionnaireActivityEventHandler NewQuestionnaireActivityEvent;

                        /// <summary>
                        /// An explicit interface event, reachable only through an IXPressEntryAPI
                        /// reference. Delegate.Combine with a null field returns the added handler.
                        /// Delegate.Remove drops the last matching entry and leaves the list
                        /// unchanged when the handler is absent.
                        /// </summary>
                        event IXPressEntryAPI.NewQuestionnaireActivityEventHandler IXPressEntryAPI.NewQuestionnaireActivity
                        {
                                add
                                {
                                        NewQuestionnaireActivityEvent = (IXPressEntryAPI.NewQuestionnaireActivityEventHandler)System.Delegate.Combine(NewQuestionnaireActivityEvent, value);
                                }
                                remove
                                {
                                        NewQuestionnaireActivityEvent = (IXPressEntryAPI.NewQuestionnaireActivityEventHandler)System.Delegate.Remove(NewQuestionnaireActivityEvent, value);
                                }
                        }
                }

                /// <summary>
                /// The fixed TCP port in every address that Connect builds.
                /// </summary>
                private const int SERVICE_PORT = 29999;
                /// <summary>
                /// Used as the timer's first delay, as its period and as the thread's sleep. The
                /// first check therefore comes ten seconds after StartRunningCheck, not at once.
                /// </summary>
                private const int RUNNING_CHECK_INTERVAL_MS = 10000;

                /// <summary>
                /// Serializes changes to the connection details with building and aborting clients.
                /// SetServiceConnectionDetails, CheckServiceConnection and Dispose take it around
                /// their CloseClient and Connect calls.
                /// </summary>
                private readonly object m_oConnectLock = new object();
                /// <summary>
                /// Sent to the service on each new session by Connect. Because it is readonly, a
                /// different name needs a new instance.
                /// </summary>
                private readonly string m_sAppName;
                /// <summary>
                /// Fixed for the life of the instance; StartRunningCheck reads it to choose between
                /// the timer and the background thread.
                /// </summary>
                private readonly bool m_bUseTimer;
                /// <summary>
                /// Connect reads these only when it builds a new client. New values given to
                /// SetServiceConnectionDetails therefore take effect with the next session.
                /// </summary>
                private string m_sMachineName, m_sLogin, m_sPassword, m_sCertIdentity;
                /// <summary>
                /// Dispose sets m_bDisposed, and the check thread's loop and RunningCheck read it
                /// to stop starting new checks.
                /// </summary>
                private bool m_bValidateCert, m_bDisposed;
                /// <summary>
                /// The live client, or null after CloseClient. The forwarding methods dereference
                /// it directly, so they throw NullReferenceException while it is null.
                /// </summary>
                private XPressEntryAPIClient m_oClient;
                /// <summary>
                /// Starts as not connected, so a first check that fails raises no status event.
                /// SetConnectionStatus changes it.
                /// </summary>
                private CONNECTION_STATUS m_iConnectionStatus = CONNECTION_STATUS.SERVICE_NOT_CONNECTED;
                /// <summary>
                /// StartRunningCheck creates only one of these two, chosen by m_bUseTimer.
                /// </summary>
                private Timer m_tmrRunningCheck;
                private Thread m_thRunningCheck;

                /// <summary>
                /// Stores the details without connecting. The first session opens on
                /// CheckServiceConnection(true, ...) or on the first running check. At this point
                /// CloseClient inside SetServiceConnectionDetails finds no client and only assigns
                /// null.
                /// </summary>
                public cXPressEntryAPIServiceInterface(string sMachineName, string sLogin, string sPassword, string sAppName, bool bValidateCert, string sCertIdentity, bool bUseTimer)
                {
                        m_sAppName = sAppName;
                        m_bUseTimer = bUseTimer;
                        SetServiceConnectionDetails(sMachineName, sLogin, sPassword, bValidateCert, sCertIdentity);
                }

                /// <summary>
                /// Takes the lock so that new details are never mixed into a connect already in
                /// progress. A running check waiting on the lock then connects with the new values.
                /// </summary>
                public void SetServiceConnectionDetails(string sMachineName, string sLogin, string sPassword, bool bValidateCert, string sCertIdentity)
                {
                        lock (m_oConnectLock)
                        {
                                m_sMachineName = sMachineName;
                                m_sLogin = sLogin;
                                m_sPassword = sPassword;
                                m_bValidateCert = bValidateCert;
                                m_sCertIdentity = sCertIdentity;
                                // The open channel still carries the old details; the next check connects with these.
                                CloseClient();
                        }
                }

                /// <summary>
                /// Returns the status after the check. With bReconnect false it only reports: a
                /// missing or non-open client gives SERVICE_NOT_CONNECTED, and sErr is left
                /// untouched. With bReconnect true it builds a new session when needed and then
                /// pings. Any exception is caught, its message goes into sErr, the client is
                /// aborted and the status becomes not connected. Example: the service is reachable
                /// and the client is null, so Connect and SilentPing succeed and the status moves
                /// to connected with one event. A second call only pings and raises nothing.
                /// </summary>
                public CONNECTION_STATUS CheckServiceConnection(bool bReconnect, ref string sErr)
                {
                        lock (m_oConnectLock)
                        {
                                try
                                {
                                        // A client in Faulted or Closed state, for example after
                                        // the Faulted handler fired, fails this test and is
                                        // replaced rather than reused.
                                        if (m_oClient == null || m_oClient.State != CommunicationState.Opened)
                                        {
                                                // Aborts the stale client before reporting or
                                                // reconnecting, so a faulted channel is released in
                                                // both branches.
                                                CloseClient();
                                                if (!bReconnect)
                                                {
                                                        SetConnectionStatus(CONNECTION_STATUS.SERVICE_NOT_CONNECTED, "Not connected to the service");
                                                        return m_iConnectionStatus;
                                                }
                                                // If Connect throws partway, m_oClient may hold a
                                                // client that never opened. The catch below aborts
                                                // it.
                                                Connect();
                                        }
                                        // The ping runs even right after Connect, so a session
                                        // that opened but cannot answer calls is still detected.
                                        m_oClient.SilentPing();
                                        // Example: with m_sMachineName "host1" the message is
                                        // "Connected to host1". Subscribers receive it only when
                                        // the status actually changes.
                                        SetConnectionStatus(CONNECTION_STATUS.SERVICE_CONNECTED, "Connected to " + m_sMachineName);
                                }
                                catch (Exception ex)
                                {
                                        // sErr is written only on failure. On success the caller's
                                        // previous text stays as it was.
                                        sErr = ex.Message;
                                        CloseClient();
                                        SetConnectionStatus(CONNECTION_STATUS.SERVICE_NOT_CONNECTED, sErr);
                                }
                                return m_iConnectionStatus;
                        }
                }

                /// <summary>
                /// Calling this again starts nothing new, because each branch starts its mechanism
                /// only while its field is still null. The timer runs RunningCheck on thread-pool
                /// threads, so two checks can overlap when one takes longer than the interval, as a
                /// 15 s open timeout can. The lock in CheckServiceConnection makes the second one
                /// wait.
                /// </summary>
                public void StartRunningCheck()
                {
                        if (m_bUseTimer)
                        {
                                if (m_tmrRunningCheck == null)
                                        m_tmrRunningCheck = new Timer(o => RunningCheck(), null, RUNNING_CHECK_INTERVAL_MS, RUNNING_CHECK_INTERVAL_MS);
                        }
                        else if (m_thRunningCheck == null)
                        {
                                // IsBackground lets the process exit without waiting for this
                                // loop. The loop sleeps before each check and ends on its first
                                // pass after Dispose sets m_bDisposed, so it can outlive Dispose
                                // by up to one interval.
                                m_thRunningCheck = new Thread(() => { while (!m_bDisposed) { Thread.Sleep(RUNNING_CHECK_INTERVAL_MS); RunningCheck(); } }) { IsBackground = true, Name = "XPressEntryAPIRunningCheck" };
                                m_thRunningCheck.Start();
                        }
                }

                /// <summary>
                /// The error text is discarded. The outcome reaches callers only through
                /// OnServiceStatusChanged, and only when the status changes.
                /// </summary>
                private void RunningCheck()
                {
                        // The ping keeps the session inside the service's receive timeout and reconnects a faulted channel.
                        string sErr = "";
                        // Skips the check once Dispose has run. This also covers a timer callback
                        // that was already queued when the timer was disposed.
                        if (!m_bDisposed)
                                CheckServiceConnection(true, ref sErr);
                }

                /// <summary>
                /// Builds, configures, opens and subscribes a new client, in that order.
                /// Credentials and behaviors are set before Open because WCF fixes a client's
                /// credentials and endpoint behaviors when it opens. CheckServiceConnection calls
                /// it while holding m_oConnectLock.
                /// </summary>
                private void Connect()
                {
                        string sAddress = "net.tcp://" + m_sMachineName + ":" + SERVICE_PORT + "/xpress_entry_api/";
                        // int.MaxValue and XmlDictionaryReaderQuotas.Max lift WCF's default limits
                        // on message size and reader quotas, so large replies such as DataTables
                        // or picture lists are not rejected. OpenTimeout of 15 s bounds Open, and
                        // SendTimeout of 30 s bounds each call, SilentPing included.
                        NetTcpBinding binding = new NetTcpBinding(SecurityMode.None) { MaxReceivedMessageSize = int.MaxValue, ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max, OpenTimeout = TimeSpan.FromSeconds(15), SendTimeout = TimeSpan.FromSeconds(30) };
                        EndpointAddress address = new EndpointAddress(sAddress);
                        // With a certificate identity the service's certificate secures the stream (Mono's net.tcp serves Transport security, not TransportWithMessageCredential).
                        if (!string.IsNullOrEmpty(m_sCertIdentity))
                        {
                                binding.Security.Mode = SecurityMode.Transport;
                                binding.Security.Transport.ClientCredentialType = TcpClientCredentialType.None;
                                // The DNS identity makes WCF check that the service's certificate
                                // matches m_sCertIdentity. The address keeps the same URI as
                                // before.
                                address = new EndpointAddress(new Uri(sAddress), EndpointIdentity.CreateDnsIdentity(m_sCertIdentity));
                        }
                        // InstanceContext(this) makes this outer instance the target of service
                        // callbacks, and its explicit IXPressEntryAPICallbacks methods turn them
                        // into events.
                        m_oClient = new XPressEntryAPIClient(new InstanceContext(this), binding, address);
                        // These are the standard WCF user name credentials and are set before
                        // Open. The header behavior added below is given the same values.
                        m_oClient.ClientCredentials.UserName.UserName = m_sLogin;
                        m_oClient.ClientCredentials.UserName.Password = m_sPassword;
                        // Mono's net.tcp carries no user name credentials (it serves SecurityMode.None or Transport): each call carries them in a header the service checks.
                        m_oClient.Endpoint.Behaviors.Add(new LoginHeaderBehavior { Login = m_sLogin, Password = m_sPassword });
                        if (!m_bValidateCert)
                                m_oClient.ClientCredentials.ServiceCertificate.Authentication.CertificateValidationMode = X509CertificateValidationMode.None;
                        // The handler only updates the status. The faulted client stays in
                        // m_oClient until the next check sees its state and replaces it.
                        m_oClient.InnerChannel.Faulted += (s, e) => SetConnectionStatus(CONNECTION_STATUS.SERVICE_NOT_CONNECTED, "The connection to the service faulted");
                        // Open can throw, for example when the 15 s open timeout runs out. The
                        // exception propagates to the catch in CheckServiceConnection.
                        m_oClient.Open();
                        // The first call on every new session is made with m_sAppName, so every
                        // reconnect repeats it.
                        m_oClient.SubscribeClient(m_sAppName);
                }

                // Adds the login header (name XPELogin, namespace urn:xpressentry:login: user name and password) to each call; 061's cXPEUserAuthentication reads it.
                private sealed class LoginHeaderBehavior : System.ServiceModel.Description.IEndpointBehavior, System.ServiceModel.Dispatcher.IClientMessageInspector
                {
                        /// <summary>
                        /// Copied from the connection details when Connect builds the behavior.
                        /// Later changes through SetServiceConnectionDetails therefore take effect
                        /// only through a new client.
                        /// </summary>
                        public string Login, Password;
                        public void AddBindingParameters(System.ServiceModel.Description.ServiceEndpoint endpoint, BindingParameterCollection parameters) { }
                        /// <summary>
                        /// Registers this same object as the client's message inspector, so
                        /// BeforeSendRequest runs for every outgoing call on this endpoint.
                        /// </summary>
                        public void ApplyClientBehavior(System.ServiceModel.Description.ServiceEndpoint endpoint, System.ServiceModel.Dispatcher.ClientRuntime runtime) { runtime.MessageInspectors.Add(this); }
                        public void ApplyDispatchBehavior(System.ServiceModel.Description.ServiceEndpoint endpoint, System.ServiceModel.Dispatcher.EndpointDispatcher dispatcher) { }
                        public void Validate(System.ServiceModel.Description.ServiceEndpoint endpoint) { }
                        /// <summary>
                        /// Adds the header to each request, SilentPing and SubscribeClient
                        /// included. A null login or password becomes an empty string, so the
                        /// header holds two strings. Returning null gives AfterReceiveReply no
                        /// correlation state, and that method leaves the reply as it is.
                        /// </summary>
                        public object BeforeSendRequest(ref Message request, IClientChannel channel)
                        {
                                request.Headers.Add(MessageHeader.CreateHeader("XPELogin", "urn:xpressentry:login", new[] { Login ?? "", Password ?? "" }));
                                return null;
                        }
                        public void AfterReceiveReply(ref Message reply, object correlationState) { }
                }

                /// <summary>
                /// Leaves m_oClient null whether Abort succeeds, throws, or there was no client.
                /// SetServiceConnectionDetails, CheckServiceConnection and Dispose call it while
                /// holding m_oConnectLock.
                /// </summary>
                private void CloseClient()
                {
                        // Mono's duplex channel never completes a graceful Close (it waits out CloseTimeout), so the session is aborted; the service drops the subscription when the channel ends.
                        try
                        {
                                m_oClient?.Abort();
                        }
                        catch (Exception)
                        {
                                // A client whose channel was never made (its factory failed to open) has nothing to abort.
                        }
                        m_oClient = null;
                }

                /// <summary>
                /// Raises OnServiceStatusChanged only on a real change, passing a bool that is true
                /// just for SERVICE_CONNECTED. Example: after a connected state, three failed
                /// checks in a row raise one event, on the first, and none after it. The next check
                /// that reconnects raises one event with true.
                /// </summary>
                private void SetConnectionStatus(CONNECTION_STATUS iStatus, string sMsg)
                {
                        if (iStatus == m_iConnectionStatus)
                                return;
                        m_iConnectionStatus = iStatus;
                        OnServiceStatusChanged?.Invoke(iStatus == CONNECTION_STATUS.SERVICE_CONNECTED, iStatus, sMsg);
                }

                /// <summary>
                /// Sets m_bDisposed first, so timer callbacks and the check thread stop starting
                /// checks. It then disposes the timer and aborts the client under the lock, so it
                /// cannot run during a connect in progress. The check thread is not joined and ends
                /// after its current sleep. No status event is raised, because SetConnectionStatus
                /// is not called.
                /// </summary>
                public void Dispose()
                {
                        m_bDisposed = true;
                        m_tmrRunningCheck?.Dispose();
                        lock (m_oConnectLock)
                                CloseClient();
                }

                /// <summary>
                /// The explicit callback methods below raise these events, each through ?.Invoke,
                /// so a callback that arrives with no subscriber does nothing.
                /// </summary>
                public event IXPressEntryAPI.OnSyncStatusChangeEventHandler OnSyncStatusChange;
                public event IXPressEntryAPI.OnAlertEventsEventHandler OnAlertEvents;
                public event IXPressEntryAPI.OnDataManagerLoggedEventEventHandler OnDataManagerLoggedEvent;
                public event IXPressEntryAPI.OnLetsEncryptLoggedEventEventHandler OnLetsEncryptLoggedEvent;
                public event IXPressEntryAPI.OnZoneOccupanciesChangedEventHandler OnZoneOccupanciesChanged;
                public event IXPressEntryAPI.OnUserZoneChangedEventHandler OnUserZoneChanged;
                public event IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImportEventHandler OnDataUpdatedFromDataManagerOrImport;
                public event IXPressEntryAPI.OnMessageToClientsEventHandler OnMessageToClients;
                public event IXPressEntryAPI.OnReaderChangedEventHandler OnReaderChanged;
                public event IXPressEntryAPI.OnReaderStatusChangedEventHandler OnReaderStatusChanged;
                public event IXPressEntryAPI.OnReaderSetupOccurredEventHandler OnReaderSetupOccurred;
                public event IXPressEntryAPI.OnHandheldSetupNumberDevicesChangedEventHandler OnHandheldSetupNumberDevicesChanged;
                public event IXPressEntryAPI.OnReaderDoorChangedEventHandler OnReaderDoorChanged;
                public event IXPressEntryAPI.OnReaderStreamConnectedEventHandler OnReaderStreamConnected;
                public event IXPressEntryAPI.OnReaderStreamDisconnectedEventHandler OnReaderStreamDisconnected;
                public event IXPressEntryAPI.OnServerLogActivityEventHandler OnServerLogActivity;
                /// <summary>
                /// SetConnectionStatus raises it, either from the thread running
                /// CheckServiceConnection or from the channel's Faulted handler set in Connect.
                /// </summary>
                public event IXPressEntryAPI.OnServiceStatusChangedEventHandler OnServiceStatusChanged;
                public event IXPressEntryAPI.OnUpdateUIActuateRelayEventHandler OnUpdateUIActuateRelay;
                public event IXPressEntryAPI.OnUpdateUiFromFreedomBoardUpdatedEventHandler OnUpdateUiFromFreedomBoardUpdated;
                public event IXPressEntryAPI.OnUpdateUIFromRFIDReaderChangesEventHandler OnUpdateUIFromRFIDReaderChanges;
                public event IXPressEntryAPI.OnEventModifiedEventHandler OnEventModified;
                public event IXPressEntryAPI.OnRFIDMessageEventHandler OnRFIDMessage;
                public event IXPressEntryAPI.OnSettingsSavedEventHandler OnSettingsSaved;
                public event IXPressEntryAPI.OnUDFsUpdatedEventHandler OnUDFsUpdated;
                public event IXPressEntryAPI.OnUserHistoryClickedEventHandler OnUserHistoryClicked;
                public event IXPressEntryAPI.OnShowErrorMessageEventHandler OnShowErrorMessage;
                /// <summary>
                /// These six come from the callback contract and are raised by the methods below
                /// whose names end in Callback or CallBack.
                /// </summary>
                public event IXPressEntryAPICallbacks.ActivityCreatedEventHandler ActivityCreated;
                public event IXPressEntryAPICallbacks.DataObjectsChangedEventHandler DataObjectsChanged;
                public event IXPressEntryAPICallbacks.DataObjectsDeletedEventHandler DataObjectsDeleted;
                public event IXPressEntryAPICallbacks.ReaderLocationUpdatedEventHandler ReaderLocationUpdated;
                public event IXPressEntryAPICallbacks.AlarmCreatedEventHandler AlarmCreated;
                public event IXPressEntryAPICallbacks.AlarmUpdatedEventHandler AlarmUpdated;

                /// <summary>
                /// Backing delegate for the explicit NewQuestionnaireActivity event.
                /// NewHealthCheckActivity invokes it.
                /// </summary>
                private IXPressEntryAPI.NewQuestionnaireActivityEventHandler NewQuestionnaireActivityEvent;

                /// <summary>
                /// An explicit interface event, reachable only through an IXPressEntryAPI
                /// reference. add and remove combine into the backing delegate and remove from it;
                /// removing a handler that was never added leaves it unchanged.
                /// </summary>
                event IXPressEntryAPI.NewQuestionnaireActivityEventHandler IXPressEntryAPI.NewQuestionnaireActivity
                {
                        add
                        {
                                NewQuestionnaireActivityEvent = (IXPressEntryAPI.NewQuestionnaireActivityEventHandler)System.Delegate.Combine(NewQuestionnaireActivityEvent, value);
                        }
                        remove
                        {
                                NewQuestionnaireActivityEvent = (IXPressEntryAPI.NewQuestionnaireActivityEventHandler)System.Delegate.Remove(NewQuestionnaireActivityEvent, value);
                        }
                }

                /// <summary>
                /// Each forwarder from here on calls m_oClient without a null check, so it needs a
                /// prior successful CheckServiceConnection. While disconnected it throws
                /// NullReferenceException, and on a faulted channel WCF throws from the call
                /// itself.
                /// </summary>
                public DataTable GetActivityFormFields(bool bRetrieveDeletedAtForms, ref string sErr)
                {
                        return m_oClient.GetActivityFormFields(bRetrieveDeletedAtForms, ref sErr);
                }

                /// <summary>
                /// Same parameter order and defaults as GetQuestionnaireHistory: sErr second, and
                /// dtTo before dtFrom.
                /// </summary>
                public DataTable GetHealthCheckHistory(List<int> lstActFormID, ref string sErr, DateTime dtTo, DateTime dtFrom, int iUserID = -1, int iCompanyID = -1, int iReaderID = -1, bool bAccessGrantedOnly = false, bool bShowDeleted = false)
                {
                        return m_oClient.GetHealthCheckHistory(lstActFormID, ref sErr, dtTo, dtFrom, iUserID, iCompanyID, iReaderID, bAccessGrantedOnly, bShowDeleted);
                }

                /// <summary>
                /// Forwards the site id, the cut-off time and iLimit to the client unchanged.
                /// </summary>
                public List<MusterActivityData> GetMusterActivities(int iMusterSiteID, DateTime dMoreRecentThan, int iLimit, ref string sErr)
                {
                        return m_oClient.GetMusterActivities(iMusterSiteID, dMoreRecentThan, iLimit, ref sErr);
                }

                public List<MusterData> GetMusters(ref string sErr)
                {
                        return m_oClient.GetMusters(ref sErr);
                }

                /// <summary>
                /// Goes through the nested client's IXPressEntryAPICommonAPIv2 cast, and mvd comes
                /// back replaced from the reply.
                /// </summary>
                public bool GetMapViewSummary(ref MapViewSummaryData mvd, ref string sErr)
                {
                        return m_oClient.GetMapViewSummary(ref mvd, ref sErr);
                }

                public List<MapViewSummaryData> GetMapViewSummaries(int iMapViewID, ref string sErr)
                {
                        return m_oClient.GetMapViewSummaries(iMapViewID, ref sErr);
                }

                public void EnableOrUpdateAlertQueueManager(cDb db)
                {
                        m_oClient.EnableOrUpdateAlertQueueManager(db);
                }

                public void DataManagerActualSendActivitiesIfAvailable()
                {
                        m_oClient.DataManagerActualSendActivitiesIfAvailable();
                }

                /// <summary>
                /// The filtering overload of GetBadgeActivity. The other overload further down
                /// takes only limit, offset and error text.
                /// </summary>
                public List<ActivityData> GetBadgeActivity(ApplicationDataTypes filterType, List<int> lstFilterIDS, string sFilterText, DateTime dMoreRecentThan, int iLimit, int iOffset, ref string sErr)
                {
                        return m_oClient.GetBadgeActivity(filterType, lstFilterIDS, sFilterText, dMoreRecentThan, iLimit, iOffset, ref sErr);
                }

                /// <summary>
                /// The filtering overload of GetBadgeActivityDataTable, with the same arguments as
                /// the GetBadgeActivity overload above but a DataTable result.
                /// </summary>
                public DataTable GetBadgeActivityDataTable(ApplicationDataTypes filterType, List<int> lstFilterIDS, string sFilterText, DateTime dMoreRecentThan, int iLimit, int iOffset, ref string sErr)
                {
                        return m_oClient.GetBadgeActivityDataTable(filterType, lstFilterIDS, sFilterText, dMoreRecentThan, iLimit, iOffset, ref sErr);
                }

                public DataTable GetTempBadges(ref string sErr)
                {
                        return m_oClient.GetTempBadges(ref sErr);
                }

                /// <summary>
                /// Sends the user and badge ids together and returns the bool and error text from
                /// the client call.
                /// </summary>
                public bool SetTempBadgeToUser(int iUserID, int iBadgeID, ref string sErr)
                {
                        return m_oClient.SetTempBadgeToUser(iUserID, iBadgeID, ref sErr);
                }

                /// <summary>
                /// Takes no arguments and has no error text, so a failure shows only as an
                /// exception.
                /// </summary>
                public string GetNextBadge()
                {
                        return m_oClient.GetNextBadge();
                }

                public BaseData GetDataObject(ApplicationDataTypes t, int iXPressEntryID, ref string sErr)
                {
                        return m_oClient.GetDataObject(t, iXPressEntryID, ref sErr);
                }

                public BaseData GetDataObjectByExternalID(ApplicationDataTypes t, string sExternalID, ref string sErr)
                {
                        return m_oClient.GetDataObjectByExternalID(t, sExternalID, ref sErr);
                }

                /// <summary>
                /// o is ref, so the caller ends up holding the object that the client call wrote
                /// back.
                /// </summary>
                public bool UpdateOrCreateDataObject(ref BaseData o, ref string sErr)
                {
                        return m_oClient.UpdateOrCreateDataObject(ref o, ref sErr);
                }

                public List<CompanyData> GetCompanies(ref string sErr)
                {
                        return m_oClient.GetCompanies(ref sErr);
                }

                public List<GroupData> GetGroups(ref string sErr)
                {
                        return m_oClient.GetGroups(ref sErr);
                }

                public List<GroupUserData> GetGroupUsers(ref string sErr)
                {
                        return m_oClient.GetGroupUsers(ref sErr);
                }

                public List<UserData> GetUsersForGroups(List<int> lstGroupIDs, ref string serr)
                {
                        return m_oClient.GetUsersForGroups(lstGroupIDs, ref serr);
                }

                public List<ZoneData> GetZones(ref string sErr)
                {
                        return m_oClient.GetZones(ref sErr);
                }

                public DataTable ListEventActivities(int iEventID, ref string sErr)
                {
                        return m_oClient.ListEventActivities(iEventID, ref sErr);
                }

                public DataTable ListSpecificEventActivities(List<int> lst, ref string sErr)
                {
                        return m_oClient.ListSpecificEventActivities(lst, ref sErr);
                }

                public DataTable GetQuestionnaireHistory(List<int> lstActFormID, ref string sErr, DateTime dtTo, DateTime dtFrom, int iUserID = -1, int iCompanyID = -1, int iReaderID = -1, bool bAccessGrantedOnly = false, bool bShowDeleted = false)
                {
                        return m_oClient.GetQuestionnaireHistory(lstActFormID, ref sErr, dtTo, dtFrom, iUserID, iCompanyID, iReaderID, bAccessGrantedOnly, bShowDeleted);
                }

                /// <summary>
                /// Reaches the nested client's NewQuestionnaireActivity, which sends the call
                /// through IXPressEntryCommonAPI.
                /// </summary>
                public void NewQuestionnaireActivity()
                {
                        m_oClient.NewQuestionnaireActivity();
                }

                public int GetCount(Type t1, string fieldName, string sWhere, ref string sErr, DbConnection conn = null)
                {
                        return m_oClient.GetCount(t1, fieldName, sWhere, ref sErr, conn);
                }

                public List<PictureData> GetPictures(List<int> lstUserIds, List<int> lstPictureIds, bool bPicture, bool bThumbnail, bool bTiny, ref string sErr)
                {
                        return m_oClient.GetPictures(lstUserIds, lstPictureIds, bPicture, bThumbnail, bTiny, ref sErr);
                }

                /// <summary>
                /// The overload with a timestamp and a ref location result. The shorter overload
                /// near the end of the class takes a different path.
                /// </summary>
                public bool SaveReaderGPSLocation(int iReaderID, string sLocationLatLng, DateTime dtTimestamp, DbConnection conn, DbTransaction trans, ref ReaderLocationData locationOut, ref string sErr)
                {
                        return m_oClient.SaveReaderGPSLocation(iReaderID, sLocationLatLng, dtTimestamp, conn, trans, ref locationOut, ref sErr);
                }

                /// <summary>
                /// Returns the client's Task directly, so awaiting and cancellation are left to the
                /// caller.
                /// </summary>
                public Task<BaseData> AsyncGetDataObject(ApplicationDataTypes XPEType, int iXPressEntryID, CancellationTokenProxy cancellationToken)
                {
                        return m_oClient.AsyncGetDataObject(XPEType, iXPressEntryID, cancellationToken);
                }

                public int GetIDScanLicenseCount(ref string sErr)
                {
                        return m_oClient.GetIDScanLicenseCount(ref sErr);
                }

                public List<ReaderData> GetAllHandhelds(ref string sErr)
                {
                        return m_oClient.GetAllHandhelds(ref sErr);
                }

                public List<ReaderData> GetReadersForTreeview(ref string sErr)
                {
                        return m_oClient.GetReadersForTreeview(ref sErr);
                }

                public List<ReaderData> GetExternalReadersForPanel(int iPanelID, ref string sErr)
                {
                        return m_oClient.GetExternalReadersForPanel(iPanelID, ref sErr);
                }

                public List<DoorData> GetAllDoors(ref string sErr)
                {
                        return m_oClient.GetAllDoors(ref sErr);
                }

                /// <summary>
                /// Sends the acknowledge flag with the whole id list in one call.
                /// </summary>
                public bool UpdateAlarms(bool bAcknowledge, List<int> lstAlarmIDs)
                {
                        return m_oClient.UpdateAlarms(bAcknowledge, lstAlarmIDs);
                }

                public LoggedInUserRoleData GetLoggedInRole()
                {
                        return m_oClient.GetLoggedInRole();
                }

                public SettingsData GetSettingsData()
                {
                        return m_oClient.GetSettingsData();
                }

                public int FindOrCreateClientReader(string sComputerName, string sGuid, ref string sReaderName)
                {
                        return m_oClient.FindOrCreateClientReader(sComputerName, sGuid, ref sReaderName);
                }

                public bool SendHandheldControlMessage(List<int> lstReaderIDs, int iControlMessage, int iUserID, string sMsg)
                {
                        return m_oClient.SendHandheldControlMessage(lstReaderIDs, iControlMessage, iUserID, sMsg);
                }

                public DataTable GetBadgePrintingDatatable(int iUserID, int iBadgeID, ref string sErr)
                {
                        return m_oClient.GetBadgePrintingDatatable(iUserID, iBadgeID, ref sErr);
                }

                /// <summary>
                /// A direct ping with no status handling. CheckServiceConnection wraps the same
                /// call with reconnecting and status updates.
                /// </summary>
                public void SilentPing()
                {
                        m_oClient.SilentPing();
                }

                public bool StartServerAndClasses(ref string sErr)
                {
                        return m_oClient.StartServerAndClasses(ref sErr);
                }

                /// <summary>
                /// Forwards all sixteen arguments in declared order; actRet and sErr are ref.
                /// </summary>
                public bool EnterExitUser(int iUserID, string sUserName, int iBadgeID, string sBadgeNo, bool bAccessGranted, int iReaderID, int iDoorID, DateTime dtTimestamp, bool bEntryDirection, ref BadgeActivityData actRet, string sMessage, int iOccupants, string sDestination, string sCompany, ref string sErr, string sFullData)
                {
                        return m_oClient.EnterExitUser(iUserID, sUserName, iBadgeID, sBadgeNo, bAccessGranted, iReaderID, iDoorID, dtTimestamp, bEntryDirection, ref actRet, sMessage, iOccupants, sDestination, sCompany, ref sErr, sFullData);
                }

                /// <summary>
                /// The [Optional] attributes on the ref sErr do not let C# callers drop it. Only
                /// callers in languages that honour them can.
                /// </summary>
                public List<AlertData> GetAlerts(int iLimit, int iOffset, [Optional, DefaultParameterValue("")] ref string sErr)
                {
                        return m_oClient.GetAlerts(iLimit, iOffset, ref sErr);
                }

                public List<AlarmActivityData> GetAlarms(SearchFilterData searchFilter, [Optional, DefaultParameterValue("")] ref string sErr)
                {
                        return m_oClient.GetAlarms(searchFilter, ref sErr);
                }

                public int GetAlarmsCount(bool bTotal, SearchFilterData searchFilter, [Optional, DefaultParameterValue("")] ref string sErr)
                {
                        return m_oClient.GetAlarmsCount(bTotal, searchFilter, ref sErr);
                }

                /// <summary>
                /// The badge id in the reply is written back through the ref iBadgeId.
                /// </summary>
                public bool SaveOrUpdateBadge(BadgeData badgeData, [Optional, DefaultParameterValue("")] ref string sErr, [Optional, DefaultParameterValue(false)] bool bDeleteBadge, [Optional, DefaultParameterValue(-1)] ref int iBadgeId)
                {
                        return m_oClient.SaveOrUpdateBadge(badgeData, ref sErr, bDeleteBadge, ref iBadgeId);
                }

                /// <summary>
                /// The defaults are filled in at the call site, so UpdateAlerts() sends true and
                /// -1.
                /// </summary>
                public bool UpdateAlerts(bool bAcknowledge = true, int iID = -1)
                {
                        return m_oClient.UpdateAlerts(bAcknowledge, iID);
                }

                public System.IO.Stream HTTPServerSSLPostOrGet(string sURL)
                {
                        return m_oClient.HTTPServerSSLPostOrGet(sURL);
                }

                public byte[] GetBody()
                {
                        return m_oClient.GetBody();
                }

                public bool SaveUserOccupancy(UserLastZoneData ulz, DbConnection conn, DbTransaction trans, [Optional, DefaultParameterValue("")] ref string sErr)
                {
                        return m_oClient.SaveUserOccupancy(ulz, conn, trans, ref sErr);
                }

                /// <summary>
                /// The timestamp stays a string throughout and is passed on without parsing.
                /// </summary>
                public bool SaveVerifyActivity(string sBadgeNo, int iUserID, bool bAccessGranted, int iReaderID, string sUnixTimeStamp, int iZoneID, string sNotes, DbConnection conn, DbTransaction trans, [Optional, DefaultParameterValue("")] ref string sErr, [Optional, DefaultParameterValue("")] string sFullData)
                {
                        return m_oClient.SaveVerifyActivity(sBadgeNo, iUserID, bAccessGranted, iReaderID, sUnixTimeStamp, iZoneID, sNotes, conn, trans, ref sErr, sFullData);
                }

                public void UpdateSplashStatus(string sMsg)
                {
                        m_oClient.UpdateSplashStatus(sMsg);
                }

                public void UpdateCachedVersionsResponse()
                {
                        m_oClient.UpdateCachedVersionsResponse();
                }

                public void RunStartupImportIfRequired()
                {
                        m_oClient.RunStartupImportIfRequired();
                }

                /// <summary>
                /// The bool-returning overload. CancelMuster(int) further down returns nothing.
                /// </summary>
                public bool CancelMuster(int iMusterSiteID, ref string sErr)
                {
                        return m_oClient.CancelMuster(iMusterSiteID, ref sErr);
                }

                public bool FinishMuster(int iMusterSiteID, int iExistingMusterID, string sMusterName, string sMusterDescription, bool bExisting, ref string sErr)
                {
                        return m_oClient.FinishMuster(iMusterSiteID, iExistingMusterID, sMusterName, sMusterDescription, bExisting, ref sErr);
                }

                public void MusterFinishedByHTTPServer(int iMusterID)
                {
                        m_oClient.MusterFinishedByHTTPServer(iMusterID);
                }

                public bool ResetMuster(int iMusterSiteID, ref string sErr)
                {
                        return m_oClient.ResetMuster(iMusterSiteID, ref sErr);
                }

                public bool MusterUsers(List<MusterActivityData> lMusterActivities, ref string sErr)
                {
                        return m_oClient.MusterUsers(lMusterActivities, ref sErr);
                }

                /// <summary>
                /// Sends the user id, reader id and reason text. The bool and sErr come from the
                /// client call.
                /// </summary>
                public bool ExitUser(int iUserID, int iReaderID, string sReason, ref string sErr)
                {
                        return m_oClient.ExitUser(iUserID, iReaderID, sReason, ref sErr);
                }

                /// <summary>
                /// Passes nine ref parameters through, so every value the reply holds for them
                /// reaches the caller's variables.
                /// </summary>
                public bool SaveAlarmActivity(AlarmType iAlarmType, AlarmSourceType iAlarmSourceType, string sSource, int iReaderID, ref int iDoorID, ref int iUserID, ref int iEnterExit, string sTimestamp, ref string sDescription, ref string sGpsLocation, ref string sFullData, ref AlarmActivityData alarmAct, DbConnection conn, DbTransaction trans, ref string sErr, [Optional, DefaultParameterValue(-1)] ref int iInsertedActivityID)
                {
                        return m_oClient.SaveAlarmActivity(iAlarmType, iAlarmSourceType, sSource, iReaderID, ref iDoorID, ref iUserID, ref iEnterExit, sTimestamp, ref sDescription, ref sGpsLocation, ref sFullData, ref alarmAct, conn, trans, ref sErr, ref iInsertedActivityID);
                }

                public void SettingsUpdated(cSettingsVariables proSettings)
                {
                        m_oClient.SettingsUpdated(proSettings);
                }

                public void DataManagerLoggedEvent2(Guid DMGuid, string sEvent, LOG_TYPE lvl)
                {
                        m_oClient.DataManagerLoggedEvent2(DMGuid, sEvent, lvl);
                }

                public void LetsEncryptLoggedEventService(string sEvent, LOG_TYPE lvl)
                {
                        m_oClient.LetsEncryptLoggedEventService(sEvent, lvl);
                }

                public void TwilioXPressEntryMessageHandler(List<Twilio.SMSMessage> lst)
                {
                        m_oClient.TwilioXPressEntryMessageHandler(lst);
                }

                public List<UserData> GetMissingMusterUsers(int iMusterSiteID, string sFilter, int iLimit, ref string sErr)
                {
                        return m_oClient.GetMissingMusterUsers(iMusterSiteID, sFilter, iLimit, ref sErr);
                }

                /// <summary>
                /// The defaults of empty, 200 and false are filled in here at the call site, as on
                /// the nested client.
                /// </summary>
                public DataTable GetMusterActivity(DateTime dMoreRecentThan, int iMusterSite, string sWhere = "", int iRecordLimit = 200, bool bShowImages = false)
                {
                        return m_oClient.GetMusterActivity(dMoreRecentThan, iMusterSite, sWhere, iRecordLimit, bShowImages);
                }

                public List<MusterActivityData> GetScannedMusterUsers(int iMusterSiteID, string sFilter, int iLimit, ref string sErr)
                {
                        return m_oClient.GetScannedMusterUsers(iMusterSiteID, sFilter, iLimit, ref sErr);
                }

                /// <summary>
                /// The void overload. Its ref iExistingMusterID receives the muster id from the
                /// reply.
                /// </summary>
                public void FinishMuster(int iMusterSiteID, string sName, string sDesc, bool bExisting, ref int iExistingMusterID, DbConnection conn = null, DbTransaction trans = null)
                {
                        m_oClient.FinishMuster(iMusterSiteID, sName, sDesc, bExisting, ref iExistingMusterID, conn, trans);
                }

                public void CancelMuster(int iMusterSiteID)
                {
                        m_oClient.CancelMuster(iMusterSiteID);
                }

                public int GetScannedCount(int iMusterSiteID)
                {
                        return m_oClient.GetScannedCount(iMusterSiteID);
                }

                public int GetUnscannedCount(int iMusterSiteID)
                {
                        return m_oClient.GetUnscannedCount(iMusterSiteID);
                }

                /// <summary>
                /// One call returns both counts through the ref ints, instead of the two separate
                /// count calls above.
                /// </summary>
                public bool GetMusterCounts(int iMusterSiteID, ref int iScannedCount, ref int iMissingCount, ref string sErr)
                {
                        return m_oClient.GetMusterCounts(iMusterSiteID, ref iScannedCount, ref iMissingCount, ref sErr);
                }

                /// <summary>
                /// Same positional order as the nested client's method. A change of parameters has
                /// to be made in the callers, here and there together.
                /// </summary>
                public bool CreateOrUpdateGuestUser(bool bNewRecord, ref int iUserID, string sFirst, string sLast, string sMiddle, string sRoleID, string sGroupID, string sCompanyID, string sBadgeNo, string sAlternateBadgeNo, string sEmployeeNo, string sB64Pic, string sIDImage, ref string sErr, string salutation, string gender, string title, string email, string address1, string address2, string city, string state, string zip, string telephone1, string telephone2, string badge_type, string company_name, string raw_scan, string TemplateType, string FP1Template, string FP2Template, string FP1Image, string FP2Image, bool is_visitor, int host_id, string sStartDate, string sEndDate, bool nda_signed, [Optional, DefaultParameterValue(null)] DbConnection conn, [Optional, DefaultParameterValue(null)] DbTransaction trans, [Optional, DefaultParameterValue(-1)] ref int iBadgeID, [Optional, DefaultParameterValue(-1)] ref int iAlternateBadgeID)
                {
                        return m_oClient.CreateOrUpdateGuestUser(bNewRecord, ref iUserID, sFirst, sLast, sMiddle, sRoleID, sGroupID, sCompanyID, sBadgeNo, sAlternateBadgeNo, sEmployeeNo, sB64Pic, sIDImage, ref sErr, salutation, gender, title, email, address1, address2, city, state, zip, telephone1, telephone2, badge_type, company_name, raw_scan, TemplateType, FP1Template, FP2Template, FP1Image, FP2Image, is_visitor, host_id, sStartDate, sEndDate, nda_signed, conn, trans, ref iBadgeID, ref iAlternateBadgeID);
                }

                /// <summary>
                /// The VisitorData argument is ref and is replaced by the object that the client
                /// call writes back.
                /// </summary>
                public bool AddVisitorToUser(int iUserID, string sFirstName, string sLastName, int iBadgeID, ref VisitorData v, ref string sErr)
                {
                        return m_oClient.AddVisitorToUser(iUserID, sFirstName, sLastName, iBadgeID, ref v, ref sErr);
                }

                public bool DeleteVisitor(int iVisitorID, ref string sErr)
                {
                        return m_oClient.DeleteVisitor(iVisitorID, ref sErr);
                }

                /// <summary>
                /// sQRDecoded is ref, with an empty default for callers that can omit it. The
                /// string result and the decoded text both come from the client call.
                /// </summary>
                public string BuildReaderSetupData(int iReaderID, [Optional, DefaultParameterValue("")] ref string sQRDecoded)
                {
                        return m_oClient.BuildReaderSetupData(iReaderID, ref sQRDecoded);
                }

                /// <summary>
                /// iReaderID is ref, so the new id from the reply reaches the caller. bCreateDoor
                /// is forwarded as given.
                /// </summary>
                public bool CreateReader(ReaderData rdr, bool bCreateDoor, ref int iReaderID, ref string sErr)
                {
                        return m_oClient.CreateReader(rdr, bCreateDoor, ref iReaderID, ref sErr);
                }

                public DoorData FindOrCreateDoor(string sName, string sErr)
                {
                        return m_oClient.FindOrCreateDoor(sName, sErr);
                }

                /// <summary>
                /// Forwards the filter, limit, offset and order unchanged and returns BaseData
                /// items for the caller to cast.
                /// </summary>
                public List<BaseData> FindDataObjects(ApplicationDataTypes tName, string sFilters, int iLimit, int iOffset, string sOrder, ref string sErr)
                {
                        return m_oClient.FindDataObjects(tName, sFilters, iLimit, iOffset, sOrder, ref sErr);
                }

                public bool RestoreDataObject(ApplicationDataTypes XPEType, BaseData bd, ref string sErr)
                {
                        return m_oClient.RestoreDataObject(XPEType, bd, ref sErr);
                }

                public List<MusterSiteData> GetMusterSites(ref string sErr)
                {
                        return m_oClient.GetMusterSites(ref sErr);
                }

                public void DownloadSMSDataNow()
                {
                        m_oClient.DownloadSMSDataNow();
                }

                public bool DeleteEvent(int iEventID, ref string sErr)
                {
                        return m_oClient.DeleteEvent(iEventID, ref sErr);
                }

                public bool DeleteEventActivities(List<int> lstActivityIDs, ref string sErr)
                {
                        return m_oClient.DeleteEventActivities(lstActivityIDs, ref sErr);
                }

                public List<EventData> ListEvents(string sSearchVal, bool bIncludeArchived, bool bOnlyUpcomingEvents, ref string sErr)
                {
                        return m_oClient.ListEvents(sSearchVal, bIncludeArchived, bOnlyUpcomingEvents, ref sErr);
                }

                public EventData LoadEvent(int iEventID, ref string sErr)
                {
                        return m_oClient.LoadEvent(iEventID, ref sErr);
                }

                public bool SaveEvent(ref EventData ev, ref string sErr)
                {
                        return m_oClient.SaveEvent(ref ev, ref sErr);
                }

                public Task<bool> CheckAndRenewLetsEncryptCertificate()
                {
                        return m_oClient.CheckAndRenewLetsEncryptCertificate();
                }

                public bool DeleteDataObjectByExternal(ApplicationDataTypes tName, string sExternalID, ref string sErr)
                {
                        return m_oClient.DeleteDataObjectByExternal(tName, sExternalID, ref sErr);
                }

                public bool DeleteDataObject(ApplicationDataTypes tName, int iXPressEntryID, ref string sErr)
                {
                        return m_oClient.DeleteDataObject(tName, iXPressEntryID, ref sErr);
                }

                /// <summary>
                /// The ref dataObj receives the object, with its dependencies, as written back by
                /// the client call.
                /// </summary>
                public bool GetDataObjectAndDepedencies(ApplicationDataTypes XPEType, bool bGetDeleted, bool bGetDeletedDependencies, ref BaseData dataObj, ref string sErr)
                {
                        return m_oClient.GetDataObjectAndDepedencies(XPEType, bGetDeleted, bGetDeletedDependencies, ref dataObj, ref sErr);
                }

                public Task<List<BaseData>> AsyncFindDataObjects(ApplicationDataTypes tName, string sFilters, int iLimit, int iOffset, string sOrder, CancellationTokenProxy cancellationToken)
                {
                        return m_oClient.AsyncFindDataObjects(tName, sFilters, iLimit, iOffset, sOrder, cancellationToken);
                }

                public Task<int> AsyncGetDataObjectCount(ApplicationDataTypes tName, string sField, string sFilters, CancellationTokenProxy cancellationToken)
                {
                        return m_oClient.AsyncGetDataObjectCount(tName, sField, sFilters, cancellationToken);
                }

                public Task<BaseData> AsyncGetDataObjectAndDepedencies(ApplicationDataTypes XPEType, bool bGetDeleted, bool bGetDeletedDependencies, int iRecordID, CancellationTokenProxy cancellationToken)
                {
                        return m_oClient.AsyncGetDataObjectAndDepedencies(XPEType, bGetDeleted, bGetDeletedDependencies, iRecordID, cancellationToken);
                }

                public List<ReaderData> GetFilteredReaders(bool bRFIDOnly, bool bEnabledOnly, [Optional, DefaultParameterValue("")] ref string sErr)
                {
                        return m_oClient.GetFilteredReaders(bRFIDOnly, bEnabledOnly, ref sErr);
                }

                public List<BadgeData> GetBadges(int iLimit, int iOffset, int iID, [Optional, DefaultParameterValue("")] ref string sErr)
                {
                        return m_oClient.GetBadges(iLimit, iOffset, iID, ref sErr);
                }

                public int GetZoneOccupantCount(int iZoneID)
                {
                        return m_oClient.GetZoneOccupantCount(iZoneID);
                }

                /// <summary>
                /// Returns users for several zones at once, while GetZoneOccupantCount takes one
                /// zone.
                /// </summary>
                public List<UserData> GetZoneOccupants(List<int> lstZoneIDs, string sFilter, int iLimit, ref string sErr)
                {
                        return m_oClient.GetZoneOccupants(lstZoneIDs, sFilter, iLimit, ref sErr);
                }

                /// <summary>
                /// Takes the same arguments as GetZoneOccupants but returns UserLastZoneData items
                /// instead of UserData.
                /// </summary>
                public List<UserLastZoneData> GetZoneOccupantsAsUserLastZoneData(List<int> lstZoneIDs, string sFilter, int iLimit, ref string sErr)
                {
                        return m_oClient.GetZoneOccupantsAsUserLastZoneData(lstZoneIDs, sFilter, iLimit, ref sErr);
                }

                /// <summary>
                /// Takes no arguments and has no error text; the string is returned as the client
                /// call gives it.
                /// </summary>
                public string GetZoneLastChanged()
                {
                        return m_oClient.GetZoneLastChanged();
                }

                /// <summary>
                /// iTotalAvailable is ref and is filled from the reply along with the returned
                /// list.
                /// </summary>
                public List<UserData> GetUsers(int iLimit, int iOffset, [Optional, DefaultParameterValue(-1)] int iID, [Optional, DefaultParameterValue("")] ref string sErr, [Optional, DefaultParameterValue("")] string sFilter, [Optional, DefaultParameterValue(-1)] ref int iTotalAvailable, [Optional, DefaultParameterValue(false)] bool bLoadUDFs)
                {
                        return m_oClient.GetUsers(iLimit, iOffset, iID, ref sErr, sFilter, ref iTotalAvailable, bLoadUDFs);
                }

                /// <summary>
                /// Both iPage and iTotalAvailable come back from the reply into the caller's
                /// variables.
                /// </summary>
                public List<UserData> GetUsersWithIncrement(int iUserID, int iLImit, ref int iPage, string sFilter, ref int iTotalAvailable, [Optional, DefaultParameterValue("")] ref string sErr)
                {
                        return m_oClient.GetUsersWithIncrement(iUserID, iLImit, ref iPage, sFilter, ref iTotalAvailable, ref sErr);
                }

                public DataTable GetBadgeActivityDataTable(int iLimit, int iOffset, [Optional, DefaultParameterValue("")] ref string sErr, [Optional, DefaultParameterValue(null)] List<UDFData> lUDFs)
                {
                        return m_oClient.GetBadgeActivityDataTable(iLimit, iOffset, ref sErr, lUDFs);
                }

                public List<ActivityData> GetBadgeActivity(int iLimit, int iOffset, [Optional, DefaultParameterValue("")] ref string sErr)
                {
                        return m_oClient.GetBadgeActivity(iLimit, iOffset, ref sErr);
                }

                public void RFIDMessage(LOG_TYPE lvl, string sMsg, string sIPAndPort, int iRFIDType, int iReaderID)
                {
                        m_oClient.RFIDMessage(lvl, sMsg, sIPAndPort, iRFIDType, iReaderID);
                }

                public void AddToActivityQueue(List<string> lsEvents, string sClient)
                {
                        m_oClient.AddToActivityQueue(lsEvents, sClient);
                }

                /// <summary>
                /// Connect already sends m_sAppName this way on each new session, so a caller using
                /// this sends another name on the same session.
                /// </summary>
                public void SubscribeClient(string sName)
                {
                        m_oClient.SubscribeClient(sName);
                }

                /// <summary>
                /// Sends the call on the current session without closing it; CloseClient is not
                /// involved.
                /// </summary>
                public void UnsubscribeClient()
                {
                        m_oClient.UnsubscribeClient();
                }

                public void XPESettingsUpdated(cSettingsVariables proSettings)
                {
                        m_oClient.XPESettingsUpdated(proSettings);
                }

                public void ServerActivityData(List<ActivityData> lActivityData)
                {
                        m_oClient.ServerActivityData(lActivityData);
                }

                public void XPEUDFsUpdated(List<UDFData> lUDFs)
                {
                        m_oClient.XPEUDFsUpdated(lUDFs);
                }

                public void UsersHistoryClicked(string sfilter)
                {
                        m_oClient.UsersHistoryClicked(sfilter);
                }

                public void ShowErrorMessage(string smsg)
                {
                        m_oClient.ShowErrorMessage(smsg);
                }

                public List<ReaderData> GetConnectedReaderStreams()
                {
                        return m_oClient.GetConnectedReaderStreams();
                }

                /// <summary>
                /// Sends to the service. The service-to-client counterpart is the explicit
                /// ReaderStreamDisconnected callback further down.
                /// </summary>
                public void ReaderStreamDisconnected(ReaderData rData)
                {
                        m_oClient.ReaderStreamDisconnected(rData);
                }

                public void ReaderDoorChanged(ReaderData r)
                {
                        m_oClient.ReaderDoorChanged(r);
                }

                public void ReaderChanged(ReaderData r)
                {
                        m_oClient.ReaderChanged(r);
                }

                public void ReaderSetupOccurred(ReaderData rdr)
                {
                        m_oClient.ReaderSetupOccurred(rdr);
                }

                public void HandheldSetupNumberDevicesChanged(int iCount)
                {
                        m_oClient.HandheldSetupNumberDevicesChanged(iCount);
                }

                public void SyncStatusChange(Guid DMGuid, SyncType st, bool bRunning, bool bupdatedone)
                {
                        m_oClient.SyncStatusChange(DMGuid, st, bRunning, bupdatedone);
                }

                public void DataUpdatedFromDataManagerOrImport(Hashtable ht)
                {
                        m_oClient.DataUpdatedFromDataManagerOrImport(ht);
                }

                public void SettingsSaved(cSettingsVariables settings)
                {
                        m_oClient.SettingsSaved(settings);
                }

                public void UDFsUpdated(List<UDFData> lUDFs)
                {
                        m_oClient.UDFsUpdated(lUDFs);
                }

                /// <summary>
                /// Sends to the service. The incoming counterpart is the explicit AlertEvents
                /// callback, which raises OnAlertEvents.
                /// </summary>
                public void AlertEvents(List<AlertData> lstAlerts, int iQueueCount)
                {
                        m_oClient.AlertEvents(lstAlerts, iQueueCount);
                }

                public bool MusterUser(int iMusterSiteID, int iStartZoneID, int iMusterZoneID, DateTime dtTime, int iUserID, string sUsername, int iBadgeID, string sBadgeNo, int iReaderID, ref string sErr)
                {
                        return m_oClient.MusterUser(iMusterSiteID, iStartZoneID, iMusterZoneID, dtTime, iUserID, sUsername, iBadgeID, sBadgeNo, iReaderID, ref sErr);
                }

                public int GetDataObjectCount(ApplicationDataTypes tName, string sField, string sFilters, ref string sErr)
                {
                        return m_oClient.GetDataObjectCount(tName, sField, sFilters, ref sErr);
                }

                /// <summary>
                /// sIP is ref, so the address that the client call writes back reaches the caller.
                /// </summary>
                public int RFID_GetReaderState(int iReaderID, ref string sIP)
                {
                        return m_oClient.RFID_GetReaderState(iReaderID, ref sIP);
                }

                public void RFID_NotifyReadersDisconnect(int iReaderID)
                {
                        m_oClient.RFID_NotifyReadersDisconnect(iReaderID);
                }

                public void RFID_NotifyReadersRemoval(int iReaderID)
                {
                        m_oClient.RFID_NotifyReadersRemoval(iReaderID);
                }

                /// <summary>
                /// Either list can be left null and is forwarded as given.
                /// </summary>
                public void RFID_NotifyReadersToUpdatePersonel(List<BadgeData> lsBadgeNo = null, List<string> lsBadgesToDelete = null)
                {
                        m_oClient.RFID_NotifyReadersToUpdatePersonel(lsBadgeNo, lsBadgesToDelete);
                }

                public void RFID_NotifyReadersToDeleteActivities(int iReaderId)
                {
                        m_oClient.RFID_NotifyReadersToDeleteActivities(iReaderId);
                }

                /// <summary>
                /// Sends -1 when the caller gives no reader id.
                /// </summary>
                public void RFID_UpdateOrCreateReaderThreadsFromDatabase(int iReaderID = -1)
                {
                        m_oClient.RFID_UpdateOrCreateReaderThreadsFromDatabase(iReaderID);
                }

                public void RFID_NotifyReaderActuateRelay(bool bOpenGate, int iReaderID, int iAntennaId, int iSeconds)
                {
                        m_oClient.RFID_NotifyReaderActuateRelay(bOpenGate, iReaderID, iAntennaId, iSeconds);
                }

                public void RFID_NotifyReaderToRestoreFactoryDefaults(int iReaderID)
                {
                        m_oClient.RFID_NotifyReaderToRestoreFactoryDefaults(iReaderID);
                }

                public void DataManagerRestartAll()
                {
                        m_oClient.DataManagerRestartAll();
                }

                public void RunActivityAndLogPurge(int iAge = -1, int iSize = -1)
                {
                        m_oClient.RunActivityAndLogPurge(iAge, iSize);
                }

                public void DataManagerSettingsUpdated(Guid DMGuid, Hashtable htSettings)
                {
                        m_oClient.DataManagerSettingsUpdated(DMGuid, htSettings);
                }

                public void DataManagerTableStateChanged(Guid DMGuid, string sKey, string sValue)
                {
                        m_oClient.DataManagerTableStateChanged(DMGuid, sKey, sValue);
                }

                public void DataManagerRunSync(Guid DMGuid, SyncType st)
                {
                        m_oClient.DataManagerRunSync(DMGuid, st);
                }

                /// <summary>
                /// Returns the bool from the client call, where DataManagerRunSync returns nothing.
                /// </summary>
                public bool DataManagerRunSyncNow(Guid DMGuid, SyncType st)
                {
                        return m_oClient.DataManagerRunSyncNow(DMGuid, st);
                }

                /// <summary>
                /// The user id is sent as a string here.
                /// </summary>
                public bool IsBadgeNumberInUse(string sBadge, string sUserID, ref string sErr)
                {
                        return m_oClient.IsBadgeNumberInUse(sBadge, sUserID, ref sErr);
                }

                public bool DeleteBadge(int iID, [Optional, DefaultParameterValue("")] ref string sErr)
                {
                        return m_oClient.DeleteBadge(iID, ref sErr);
                }

                public List<ReaderData> GetAllReaders(ref string sErr)
                {
                        return m_oClient.GetAllReaders(ref sErr);
                }

                /// <summary>
                /// sErr comes before the optional reader id, which defaults to -1.
                /// </summary>
                public int GetIDScanReaderCount(ref string sErr, int iReaderID = -1)
                {
                        return m_oClient.GetIDScanReaderCount(ref sErr, iReaderID);
                }

                public string GetIDScanLicense(ref string sErr)
                {
                        return m_oClient.GetIDScanLicense(ref sErr);
                }

                public string GetIDScanMRZLicense(ref string sErr)
                {
                        return m_oClient.GetIDScanMRZLicense(ref sErr);
                }

                /// <summary>
                /// Each explicit IXPressEntryAPICallbacks method is a service-to-client call that
                /// reaches this instance through the InstanceContext built in Connect. It re-raises
                /// one event with ?.Invoke, so with no subscriber it does nothing. Handlers run on
                /// whatever thread WCF dispatches the callback on.
                /// </summary>
                void IXPressEntryAPICallbacks.EventModified(int iEventID)
                {
                        OnEventModified?.Invoke(iEventID);
                }

                /// <summary>
                /// Passes iConnectionStatus and localId on as plain ints, with no mapping to
                /// CONNECTION_STATUS.
                /// </summary>
                void IXPressEntryAPICallbacks.UpdateUIFromRFIDReaderChanges(int iConnectionStatus, int localId)
                {
                        OnUpdateUIFromRFIDReaderChanges?.Invoke(iConnectionStatus, localId);
                }

                void IXPressEntryAPICallbacks.UpdateUIActuateRelay(int iRFIDReaderID, bool bSuccess, bool bOn, int iPort, string sErr)
                {
                        OnUpdateUIActuateRelay?.Invoke(iRFIDReaderID, bSuccess, bOn, iPort, sErr);
                }

                /// <summary>
                /// Forwards all four ints unchanged, including the parameter spelled iCurrentINdex.
                /// </summary>
                void IXPressEntryAPICallbacks.UpdateUiFromFreedomBoardUpdated(int iRFID, int iBadges, int iBadgeLength, int iCurrentINdex)
                {
                        OnUpdateUiFromFreedomBoardUpdated?.Invoke(iRFID, iBadges, iBadgeLength, iCurrentINdex);
                }

                /// <summary>
                /// Hands the activity list to ActivityCreated subscribers as it arrived from the
                /// service.
                /// </summary>
                void IXPressEntryAPICallbacks.ActivityCreatedCallback(List<ActivityData> lst)
                {
                        ActivityCreated?.Invoke(lst);
                }

                /// <summary>
                /// Changed objects arrive as a BaseData list, so subscribers cast each item to its
                /// concrete class.
                /// </summary>
                void IXPressEntryAPICallbacks.DataObjectsChangedCallBack(List<BaseData> lst)
                {
                        DataObjectsChanged?.Invoke(lst);
                }

                /// <summary>
                /// Deleted objects arrive the same way as changed ones, as a BaseData list.
                /// </summary>
                void IXPressEntryAPICallbacks.DataObjectsDeletedCallBack(List<BaseData> lst)
                {
                        DataObjectsDeleted?.Invoke(lst);
                }

                public void ClearHTTPServiceCache()
                {
                        m_oClient.ClearHTTPServiceCache();
                }

                public void DumpHTTPServiceCache(string sTable)
                {
                        m_oClient.DumpHTTPServiceCache(sTable);
                }

                public void SetDebugHTTPCacheForTable(string sTable, int iLevel, bool bEnabled)
                {
                        m_oClient.SetDebugHTTPCacheForTable(sTable, iLevel, bEnabled);
                }

                public void DataObjectsUpdated(List<BaseData> lst)
                {
                        m_oClient.DataObjectsUpdated(lst);
                }

                public void UserLastZoneHasChanged(List<UserLastZoneData> lst)
                {
                        m_oClient.UserLastZoneHasChanged(lst);
                }

                void IXPressEntryAPICallbacks.OnUserHistoryClicked(string filterString)
                {
                        OnUserHistoryClicked?.Invoke(filterString);
                }

                void IXPressEntryAPICallbacks.OnShowErrorMessage(string smsg)
                {
                        OnShowErrorMessage?.Invoke(smsg);
                }

                /// <summary>
                /// Raises AlarmUpdated with the list, while AlarmCreatedCallback below carries a
                /// single alarm.
                /// </summary>
                void IXPressEntryAPICallbacks.AlarmUpdatedCallback(List<AlarmActivityData> lst)
                {
                        AlarmUpdated?.Invoke(lst);
                }

                /// <summary>
                /// The overload without the timestamp and the ref location of the other
                /// SaveReaderGPSLocation. It goes through m_oClient.InnerChannel cast to
                /// IXPressEntryAPICallbacks rather than through the nested client's methods.
                /// </summary>
                public bool SaveReaderGPSLocation(int iReaderID, string sLocationLatLng, DbConnection conn, DbTransaction trans, ref string sErr)
                {
                        return ((IXPressEntryAPICallbacks)m_oClient.InnerChannel).SaveReaderGPSLocation(iReaderID, sLocationLatLng, conn, trans, ref sErr);
                }

                /// <summary>
                /// Raises ReaderLocationUpdated with the single location object from the service.
                /// </summary>
                void IXPressEntryAPICallbacks.ReaderLocationUpdatedCallback(ReaderLocationData readerLocationData)
                {
                        ReaderLocationUpdated?.Invoke(readerLocationData);
                }

                /// <summary>
                /// Uses the same InnerChannel path as the shorter SaveReaderGPSLocation and
                /// forwards every argument in declared order.
                /// </summary>
                public bool SaveUserAccessCount(int iUserID, int iPolyTable, int iPolyID, int iCount, DbConnection conn, DbTransaction trans, ref string sErr)
                {
                        return ((IXPressEntryAPICallbacks)m_oClient.InnerChannel).SaveUserAccessCount(iUserID, iPolyTable, iPolyID, iCount, conn, trans, ref sErr);
                }

                /// <summary>
                /// Raises AlarmCreated with the single alarm object from the service.
                /// </summary>
                void IXPressEntryAPICallbacks.AlarmCreatedCallback(AlarmActivityData alarmData)
                {
                        AlarmCreated?.Invoke(alarmData);
                }

                /// <summary>
                /// Raises OnUserZoneChanged with the list from the service.
                /// </summary>
                void IXPressEntryAPICallbacks.UserZoneChanged(List<UserLastZoneData> lstULZ)
                {
                        OnUserZoneChanged?.Invoke(lstULZ);
                }

                void IXPressEntryAPICallbacks.MessageToClients(string smsg)
                {
                        OnMessageToClients?.Invoke(smsg);
                }

                /// <summary>
                /// Both this callback and DataManagerLoggedEvent below raise
                /// OnDataManagerLoggedEvent with the same arguments, so subscribers cannot tell
                /// which of them fired.
                /// </summary>
                void IXPressEntryAPICallbacks.LoggedEventCallbackToClients(Guid DMGuid, string sEvent, LOG_TYPE lvl)
                {
                        OnDataManagerLoggedEvent?.Invoke(DMGuid, sEvent, lvl);
                }

                void IXPressEntryAPICallbacks.DataManagerLoggedEvent(Guid DMGuid, string sEvent, LOG_TYPE lvl)
                {
                        OnDataManagerLoggedEvent?.Invoke(DMGuid, sEvent, lvl);
                }

                /// <summary>
                /// Both this callback and the next raise OnLetsEncryptLoggedEvent with the same
                /// text and level.
                /// </summary>
                void IXPressEntryAPICallbacks.LetsEncryptCallbackToClients(string sEvent, LOG_TYPE lvl)
                {
                        OnLetsEncryptLoggedEvent?.Invoke(sEvent, lvl);
                }

                void IXPressEntryAPICallbacks.LetsEncryptLoggedEvent(string sEvent, LOG_TYPE lvl)
                {
                        OnLetsEncryptLoggedEvent?.Invoke(sEvent, lvl);
                }

                /// <summary>
                /// The event has no arguments, so nothing about the change is passed on to
                /// subscribers.
                /// </summary>
                void IXPressEntryAPICallbacks.ZoneOccupanciesChanged()
                {
                        OnZoneOccupanciesChanged?.Invoke();
                }

                /// <summary>
                /// Passes the LogEntry list on unchanged.
                /// </summary>
                void IXPressEntryAPICallbacks.ServerLogActivity(List<LogEntry> lstLM)
                {
                        OnServerLogActivity?.Invoke(lstLM);
                }

                /// <summary>
                /// Raises OnReaderStreamConnected with the ReaderData object from the callback.
                /// </summary>
                void IXPressEntryAPICallbacks.ReaderStreamConnected(ReaderData rData)
                {
                        OnReaderStreamConnected?.Invoke(rData);
                }

                void IXPressEntryAPICallbacks.ReaderStreamDisconnected(ReaderData rData)
                {
                        OnReaderStreamDisconnected?.Invoke(rData);
                }

                void IXPressEntryAPICallbacks.ReaderDoorChanged(ReaderData r)
                {
                        OnReaderDoorChanged?.Invoke(r);
                }

                void IXPressEntryAPICallbacks.ReaderChanged(ReaderData r)
                {
                        OnReaderChanged?.Invoke(r);
                }

                void IXPressEntryAPICallbacks.ReaderSetupOccurred(ReaderData rdr)
                {
                        OnReaderSetupOccurred?.Invoke(rdr);
                }

                void IXPressEntryAPICallbacks.HandheldSetupNumberDevicesChanged(int iCount)
                {
                        OnHandheldSetupNumberDevicesChanged?.Invoke(iCount);
                }

                /// <summary>
                /// Forwards the Guid, sync type and both flags unchanged.
                /// </summary>
                void IXPressEntryAPICallbacks.SyncStatusChange(Guid DMGuid, SyncType st, bool bRunning, bool bupdatedone)
                {
                        OnSyncStatusChange?.Invoke(DMGuid, st, bRunning, bupdatedone);
                }

                /// <summary>
                /// Passes the Hashtable from the callback on without copying it.
                /// </summary>
                void IXPressEntryAPICallbacks.DataUpdatedFromDataManagerOrImport(Hashtable ht)
                {
                        OnDataUpdatedFromDataManagerOrImport?.Invoke(ht);
                }

                void IXPressEntryAPICallbacks.SettingsSaved(cSettingsVariables settings)
                {
                        OnSettingsSaved?.Invoke(settings);
                }

                void IXPressEntryAPICallbacks.UDFsUpdated(List<UDFData> lUDFs)
                {
                        OnUDFsUpdated?.Invoke(lUDFs);
                }

                /// <summary>
                /// Passes the alert list and the queue count on together.
                /// </summary>
                void IXPressEntryAPICallbacks.AlertEvents(List<AlertData> lstAlerts, int iQueueCount)
                {
                        OnAlertEvents?.Invoke(lstAlerts, iQueueCount);
                }

                /// <summary>
                /// Raises the outer class's OnReaderStatusChanged, not the nested client's event of
                /// the same name.
                /// </summary>
                void IXPressEntryAPICallbacks.ReaderStatusChanged(List<ReaderStatusData> lst)
                {
                        OnReaderStatusChanged?.Invoke(lst);
                }

                /// <summary>
                /// The callback named for health checks raises the handlers that were added through
                /// the explicit NewQuestionnaireActivity event.
                /// </summary>
                void IXPressEntryAPICallbacks.NewHealthCheckActivity()
                {
                        NewQuestionnaireActivityEvent?.Invoke();
                }
        }
}
