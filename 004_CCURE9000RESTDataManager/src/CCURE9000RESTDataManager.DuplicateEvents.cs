using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using System.Timers;
using System.Windows.Forms;
using DataManagerBase;
using Microsoft.AspNet.SignalR.Client;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using Timer = System.Timers.Timer;
using Microsoft.AspNet.SignalR.Client.Transports;
using Microsoft.AspNet.SignalR.Client.Http;
using Ralvaria.Forms;
using Ralvaria.Models;

namespace CCURE9000RESTDataManager
{
    public partial class CCURE9000RESTDataManager: cBaseDataManager
    {   
        //Last received event, used to filter out the duplicate notifications in change subscription.
        CCURERestEvent LastObjectEvent;
        /// <summary>
        /// Compares the incoming event with LastObjectEvent only; this method never updates
        /// LastObjectEvent, so a repeat is caught only when it directly follows the event it
        /// copies.
        /// </summary>
        private bool IsDuplicateEvent(CCURERestEvent eventData)
        {
            //If LastObjectEvent is null return false;
            if(LastObjectEvent == null)
            {
                return false;
            }
            // incomingData is parsed from the incoming event and lastData from the stored one; both are
            // dynamic, so the ClassType and ObjectID comparisons run at runtime on JToken values.
            dynamic incomingData = JObject.Parse(eventData.dsoString);
            dynamic lastData = JObject.Parse(LastObjectEvent.dsoString);
            //Don't check events whose changed props include AreaAccessTime for duplication
            if (eventData.changedPropsString != null && eventData.changedPropsString.Contains("AreaAccessTime")) return false;
            if (eventData.NotificationType == "ObjectChanged")
            {
                // ObjectChanged repeats must also share NotificationTime and carry a non-empty
                // changed-property list; an empty list is never treated as a duplicate.
                if (LastObjectEvent.NotificationType == "ObjectChanged" && LastObjectEvent.NotificationTime == eventData.NotificationTime && (incomingData.ClassType == lastData.ClassType) && (incomingData.ObjectID == lastData.ObjectID) && !string.IsNullOrEmpty(eventData.changedPropsString) && !eventData.changedPropsString.Contains("AreaAccessTime"))
                {
                    return true;
                }
                else return false;
            }
            else
            {
                // Other notification kinds ignore time, so two same-kind events on one object
                // always count as duplicates.
                if(LastObjectEvent.NotificationType == eventData.NotificationType && (incomingData.ClassType == lastData.ClassType) && (incomingData.ObjectID == lastData.ObjectID))
                {
                    return true;
                }
                else return false;
            }
        }
    }
}
