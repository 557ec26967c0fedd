/*
 * Converts JSON objects from the REST source into time zone interval and zone records, appends
 * them to a caller-supplied list, and declares the delegate shapes and event holder used elsewhere
 * in the class. An interval is linked to its parent timezone in one of two ways. If that timezone
 * is already in the same list, the interval is attached to it as a dependency. Otherwise the
 * parent's id is looked up through g_dbConn. Timezones therefore need to be added to the list
 * before their intervals for in-list linking to happen.
 */
using RestSharp;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Windows.Forms;
using Ralvaria.Models;
using Ralvaria.Utilities;
using Ralvaria.Forms;
using Microsoft.AspNet.SignalR.Client;
using Microsoft.AspNet.SignalR.Client.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Net.Security;
using System.Data;

namespace CCURE9000RESTDataManager
{
	public partial class CCURE9000RESTDataManager: DataManagerBase.cBaseDataManager
	{
	
		#region Helper Methods
		private void MapTimeZoneInterval(JObject timeZoneIntervalObject, ref List<BaseData> lstTimeZoneIntervals) {

			TimezoneIntervalData timezoneIntervalData = new TimezoneIntervalData();

			bool boolLinked = false;

			//time zone would be deleted
			if (timeZoneIntervalObject == null || String.IsNullOrEmpty(timeZoneIntervalObject.ToString()) || timeZoneIntervalObject["DurationTime"].ToString() == "0") {
				//just do nothing because they get added as timezones + timezone intervals already
				return;
			}

			
			// external_data keeps the raw ScheduleID, which identifies the parent timezone; the
			// prefix is added again when matching or looking it up.
			timezoneIntervalData.external_id = GetExternalIDPrefix() + timeZoneIntervalObject["ObjectID"].ToString();
			timezoneIntervalData.external_data = timeZoneIntervalObject["ScheduleID"].ToString();

			//see if the parent timezone exists 
			if (lstTimeZoneIntervals.OfType<TimezoneData>().Any()) {
				// Only a parent whose external_id equals prefix plus ScheduleID and whose
				// deleted_at is empty counts as a match, so a deleted parent falls through to the
				// database lookup.
				TimezoneData timezoneTest = lstTimeZoneIntervals.OfType<TimezoneData>().Where(x => (x.external_id == GetExternalIDPrefix()+ timezoneIntervalData.external_data && String.IsNullOrEmpty(x.deleted_at))).FirstOrDefault();
				if (timezoneTest != null) {
					boolLinked = true;
					// Rather than setting timezone_id now, the interval is registered on the
					// parent under the field name "timezone_id".
					timezoneTest.lstDependencies.Add(new BaseDataDependency("timezone_id", timezoneIntervalData));
				}
			}
			
			if (!boolLinked) {
				// Looks up the id of the row in the timezones table whose external_id equals
				// prefix plus ScheduleID.
				timezoneIntervalData.timezone_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() + timezoneIntervalData.external_data, "timezones", "external_id");
			}

			// If any conversion below throws, the error is logged and the interval is never added
			// to the list.
			try {
				// A missing or null day flag becomes false; a value that cannot convert to bool
				// throws into the catch.
				timezoneIntervalData.sunday = timeZoneIntervalObject["Sunday"]?.Value<bool?>() ?? false;
				timezoneIntervalData.monday = timeZoneIntervalObject["Monday"]?.Value<bool?>() ?? false;
				timezoneIntervalData.tuesday = timeZoneIntervalObject["Tuesday"]?.Value<bool?>() ?? false;
				timezoneIntervalData.wednesday = timeZoneIntervalObject["Wednesday"]?.Value<bool?>() ?? false;
				timezoneIntervalData.thursday = timeZoneIntervalObject["Thursday"]?.Value<bool?>() ?? false;
				timezoneIntervalData.friday = timeZoneIntervalObject["Friday"]?.Value<bool?>() ?? false;
				timezoneIntervalData.saturday = timeZoneIntervalObject["Saturday"]?.Value<bool?>() ?? false;

				DateTime outDateTime;
                // A missing or unparsable time leaves start_time or end_time at whatever
                // TimezoneIntervalData sets by default.
                if (DateTime.TryParse((timeZoneIntervalObject["StartTimeAsDateTime"])?.ToString(), out outDateTime)) {
					timezoneIntervalData.start_time = outDateTime;
                }
                if (DateTime.TryParse((timeZoneIntervalObject["EndTimeAsDateTime"])?.ToString(), out outDateTime)) {
					timezoneIntervalData.end_time = outDateTime;
                }

				lstTimeZoneIntervals.Add(timezoneIntervalData);

			} catch (Exception ex) {
				RaiseLoggedEvent("Error in map timezone interval: " + modGeneral.GetExceptionText(ex), Logging.LOG_TYPE.ERROR);
			}

		}

		private void MapZone(JObject zoneObject, ref List<BaseData> lstZones)
		{

			ZoneData zoneData = new ZoneData();

			//holder will be deleted
			if (zoneObject == null || string.IsNullOrEmpty(zoneObject.ToString()))
			{
				lstZones.Add(zoneData);
				return;
			}

		

			zoneData.external_id = GetExternalIDPrefix() + zoneObject["ObjectID"].ToString();
			zoneData.name = zoneObject["Name"].ToString();
			zoneData.description = zoneObject["Description"].ToString();

			lstZones.Add(zoneData);

		}

		//add all months to a list so we can easily loop through
		private static readonly List<string> months = new List<string>() { "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December" };


		#endregion Helper Methods

		#region Delegates
		public delegate void MapDelegateFromSE(JObject objectName, ref List<BaseData> baseData, DbConnection conn, DbTransaction trans, bool fromSE);
		public delegate void MapDelegateDB(JObject objectName, ref List<BaseData> baseData, DbConnection conn, DbTransaction trans);
		/// <summary>
		/// Matches the signature of MapTimeZoneInterval and MapZone, so either can be passed where
		/// a mapper is expected.
		/// </summary>
		public delegate void MapDelegate(JObject objectName, ref List<BaseData> baseData);
		public delegate void RaiseRemoved(List<BaseData> baseData);
		public delegate void RaiseUpdated(List<BaseData> baseData);

		[Serializable]
		class CCURERestEvent
		{

			public String dsoString;
			public bool isJournalEvent;
			public String NotificationType;
			public DateTime NotificationTime;
			public String changedPropsString = null;


			/// <summary>
			/// data is dynamic, so a payload lacking Notification, NotificationDSO or ChangedProps
			/// fails only at run time.
			/// </summary>
			public CCURERestEvent(dynamic data, bool isJournalEvent, String NotificationType, DateTime NotificationTime)
			{
				if (isJournalEvent)
				{
					dsoString = data.Notification.ToString();
				}
				else
				{
					dsoString = data.NotificationDSO.ToString();
				}

				this.isJournalEvent = isJournalEvent;
				this.NotificationType = NotificationType;
				this.NotificationTime = NotificationTime;

				// Changed properties are kept only for non-journal ObjectChanged notifications;
				// every other event leaves changedPropsString null.
				if (!isJournalEvent && NotificationType == "ObjectChanged")
				{
					changedPropsString = data.ChangedProps.ToString();
				}
				else
				{
					changedPropsString = null;
				}
			}
		}



		private delegate void OnDataReceived(CCURE9000RESTDataManager.CCURERestEvent eventData);
		#endregion Delegates


	}
}
