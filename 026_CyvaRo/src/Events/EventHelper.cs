/*
 * Turns a validated event body into a badge update through one CYVELINDataManager instance,
 * fetched when the class initializes. The id comes from badgeId, or from permitId with isPermit
 * set. UpdateEventBadge runs only after GetStatus succeeds.
 */
using DataManagerBase;
using Newtonsoft.Json.Linq;
using CyvaRo.Api;

namespace CyvaRo.Events
{
    public static class EventHelper
    {

        // Singleton CYVELINDataManager instance
        private static CYVELINDataManager eventDM = CYVELINDataManager.getInstance();

        public static bool ProcessBadgeEvent(JObject eventDataJson, ref string sErr)
        {
            bool isPermit = false;

            // Check if badgeId given or permitId
            int badgeId;
            if (eventDataJson.ContainsKey("badgeId")) 
            {
                badgeId = (int)eventDataJson["badgeId"];
            }
            else 
            {
                badgeId = (int)eventDataJson["permitId"];
                isPermit = true;
            }

            // First, get CYVELINDataManger status
            return eventDM.GetStatus(ref sErr) && (eventDM.UpdateEventBadge(badgeId, isPermit, ref sErr));
        }
    }
}
