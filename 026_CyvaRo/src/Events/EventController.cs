/*
 * Exposes a Web API controller that accepts badge or permit update events as JSON and answers
 * health checks. Post checks that the body carries an integer badgeId or permitId. It then hands
 * the body to EventHelper.ProcessBadgeEvent and wraps the outcome in a small JSON reply whose HTTP
 * status follows success.
 */
using Newtonsoft.Json.Linq;
using System.Text;
using System.Web.Http;
using System.Net.Http;
using System.Net;

namespace CyvaRo.Events
{
    public class EventController : ApiController
    {

        // POST api/<controller>
        /// <summary>
        /// POST card badge update - Accepts a JSON object in request body
        /// </summary>
        /// <returns>HttpResponseMessage</returns>
        public HttpResponseMessage Post([FromBody]JObject eventDataJson)
        {
            string sErr = "";

            //if no badgeId or permitId, return bad request
            if (eventDataJson == null || (!eventDataJson.ContainsKey("badgeId") && !eventDataJson.ContainsKey("permitId")))
            {
                return new HttpResponseMessage()
                {
                    StatusCode = HttpStatusCode.BadRequest,
                    Content = new StringContent("Missing required fields. Please specify badge or permitId.")
                };
            } 
            else
            {
                // badgeId takes precedence: when both keys are present, only badgeId is validated
                // here, and EventHelper also reads only badgeId.
                if (eventDataJson.ContainsKey("badgeId"))
                {
                    // A JSON null renders as an empty string and a value like 12a fails TryParse,
                    // so both get 400, while a numeric string such as 42 passes.
                    if (string.IsNullOrEmpty(eventDataJson["badgeId"].ToString()) || !int.TryParse(eventDataJson["badgeId"].ToString(), out int badgeId))
                    {
                        return new HttpResponseMessage()
                        {
                            StatusCode = HttpStatusCode.BadRequest,
                            Content = new StringContent("The badgeId provided must be a non-null integer.")
                        };
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(eventDataJson["permitId"].ToString()) || !int.TryParse(eventDataJson["permitId"].ToString(), out int permitId))
                    {
                        return new HttpResponseMessage()
                        {
                            StatusCode = HttpStatusCode.BadRequest,
                            Content = new StringContent("The permitId provided must be a non-null integer.")
                        };
                    }
                }
            }

            bool success = EventHelper.ProcessBadgeEvent(eventDataJson, ref sErr);

            // Construct return obj
            var returnObj = new JObject();
            // The reply is always a JSON object with Status and Error. Error reads None when sErr
            // stayed empty, and a failed update returns 400 rather than 500.
            returnObj.Add("Status", success ? "Badge Update Success." : "Badge Update Failed.");
            returnObj.Add("Error", string.IsNullOrEmpty(sErr) ? "None" : sErr);

            var returnStr = returnObj.ToString();

            return new HttpResponseMessage(success ? HttpStatusCode.OK : HttpStatusCode.BadRequest)
            {
                Content = new StringContent(returnStr, Encoding.UTF8, "application/json")
            };
        }

        // GET api/<controller>
        /// <summary>
        /// GET request to verify server state
        /// </summary>
        /// <returns>HttpResponseMessage</returns>
        public HttpResponseMessage Get()
        {
            return new HttpResponseMessage()
            {
                StatusCode = HttpStatusCode.OK,
                Content = new StringContent("Event server alive.")
            };
        }

    }
}
