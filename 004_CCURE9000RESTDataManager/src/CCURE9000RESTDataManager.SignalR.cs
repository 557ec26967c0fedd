using DataManagerBase;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using CCURE9000RESTDataManager.Api;
using Newtonsoft.Json;
using Ralvaria.Utilities;
using System.Security.Principal;
using Microsoft.AspNet.SignalR.Client;
using static Ralvaria.Utilities.Logging;
using Exception = System.Exception;
using System.Net;

namespace CCURE9000RESTDataManager
{
    public partial class CCURE9000RESTDataManager : cBaseDataManager
    {
        #region SignalR

        /// <summary>
        /// Event hub function to listen to CCure Events. SignalR provides the notification object,
        /// whose NotificationType is the Event Notification Type Code (i.e. "HoldOpen").
        /// </summary>
        /// <param name="data"></param>
        void SignalRDataReceived(dynamic data)
        {
            try
            {
                // Local time is the fallback when the notification carries no modified time.
                DateTime LastModifiedTime = DateTime.Now;
                if (data.NotificationDSO.LastModifiedTime != null)
                {
                    //For some reason the signal r timestamp doesnt format to a compatable format so we will manually format it.
                    LastModifiedTime = DateTime.Parse(data.NotificationDSO.LastModifiedTime.ToString());
                }
                CCURERestEvent e = new CCURERestEvent(data, false, data.NotificationType.ToString(), LastModifiedTime);
                if (data != null && !IsDuplicateEvent(e))
                {
                    SoftwareEventHandler(e);
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and not rethrown, so one bad notification does not break
                // the receive callback.
                RaiseLoggedEvent("Exception in Software event received: " + modGeneral.GetExceptionText(ex), LOG_TYPE.ERROR);
            }
        }

        /// <summary>
        /// Subscribes to SignalR notifications and starts successfully only after it gets a successful response back.
        /// </summary>
        private async Task<bool> RegisterNotifications()
        {
            var success = true;
            var sErr = "";
            success = BeginSession(ref sErr);

            if (!success)
            {
                RaiseLoggedEvent("Not connected so unable to register SignalR notifications", LOG_TYPE.ERROR);
                return false;
            }

            if (success)
            {
                // Registration goes on only if unregistering the earlier notifications succeeded.
                success = await UnregisterNotifications();
            }

            if (success && hub != null && myhubproxy != null)
            {
                List<Task> x = new List<Task>();

                try
                {
                    success = false;

                    foreach (var eventType in eventTypes)
                    {
                        // One subscribe call per event type, all started before any is awaited so
                        // they run concurrently.
                        x.Add(myhubproxy.Invoke("subscribeForNotifications", (object)ApiGenerator.SessionId, eventType));
                    }

                    // The handler is attached before awaiting the subscriptions, so notifications
                    // that arrive as soon as any subscription completes are not missed.
                    notifySub = myhubproxy.On("notifyTypeMessage", SignalRDataReceived);

                    // If any subscribe call fails, WhenAll throws, success stays false and the
                    // catch logs the error text.
                    await Task.WhenAll(x);

                    success = true;
                    // The session is recorded as the event session only after every subscription
                    // has succeeded.
                    m_sSessionForEvents = ApiGenerator.SessionId;
                }
                catch (Exception ex)
                {
                    sErr = sErr + ex.Message + "\n";
                    RaiseLoggedEvent("Unable to get live updates from CCURE, " + sErr, LOG_TYPE.ERROR);
                }
            }
            // Success needs a completed registration, a connected hub and empty error text; any message
            // collected above forces a false result.
            if (success && hub != null && hub.State == ConnectionState.Connected && sErr == "")
            {
                return true;
            }
            else
            {
                success = false;
                RaiseLoggedEvent("Unable to get live updates from CCURE, " + sErr, LOG_TYPE.ERROR);
            }
            return success;
        }

        private void ProcessHubException(HubException hubEx)
        {
            string sDetails = "Error in creating SignalR connection: " + modGeneral.GetExceptionText(hubEx);

            // The status code and response body from the hub error are appended to the logged
            // details.
            var error = hubEx.GetError();
            string bodyResponse = error.ResponseBody;
            HttpStatusCode StatusCode = error.StatusCode;
            sDetails += "\nHubException SignalR Error with Status Code: " + StatusCode.ToString() +
                        " and Response Body: " + bodyResponse;

            RaiseLoggedEvent(sDetails, LOG_TYPE.ERROR);
        }

        #endregion SignalR
    }

}
