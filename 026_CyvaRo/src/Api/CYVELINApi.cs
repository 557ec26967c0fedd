/*
 * Wraps the CYVELIN web service over RestSharp. The constructor fills any missing connection
 * settings with defaults and creates one client. Login fetches a token pair and installs it as a
 * default Authorization header and a cookie. The other methods reuse that client for lookups and
 * transaction posts, so Login runs before them. Settings and tokens live in the static
 * CYVELINApiHelper properties, so every instance shares them. Lookup methods return null on an
 * HTTP failure and append the status and body to the caller's sErr buffer. ProcessTransaction
 * instead maps each failure to an ACTIVITY_RESULT.
 */
using System;
using System.Linq;
using System.Net;
using DataManagerBase;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using CyvaRo.Objects;
using Ralvaria.Models;
using Ralvaria.Utilities;
using static Ralvaria.Models.modXPEModelDataTypes;

namespace CyvaRo.Api
{
    public partial class CYVELINApi
    {
        /// <summary>
        /// Shared by every request this instance makes, so the default Authorization header and
        /// cookie container set in Login apply to all later calls.
        /// </summary>
        public RestClient restClient;
        public const string DEFAULT_CYVELIN_BASE_PATH = "https://accesscontrol.example/dwr/jsonp/";
        public const string DEFAULT_CYVELIN_USER_NAME = "XPRESSENTRY";
        public const string DEFAULT_CYVELIN_PASSWORD = "PASSWORD";
        public const string CYVELIN_STATUS_ID_SUCCESS = "01";
        /// <summary>
        /// Compared for exact equality in Login, trailing newline included, to detect a login the
        /// server answered with an empty array.
        /// </summary>
        public const string CYVELIN_EMPTY_RESPONSE = "[]\n";
        /// <summary>
        /// Matched as a substring anywhere in the Login response body, not as a whole value.
        /// </summary>
        public const string CYVELIN_ERROR_RESPONSE = "error";
        /// <summary>
        /// EXPIRED and TIME are compared against activity notes after the notes are upper-cased, so
        /// these constants must stay upper case to ever match.
        /// </summary>
        private const string EXPIRED = "BADGE EXPIRED";
        private const string TIME = "NOT AT THIS TIME";

        public CYVELINApi()
        {
            // Defaults apply only to settings that are still null, so values assigned to
            // CYVELINApiHelper before construction are kept.
            if (CYVELINApiHelper.BaseUrl == null) { CYVELINApiHelper.BaseUrl = DEFAULT_CYVELIN_BASE_PATH; }
            if (CYVELINApiHelper.Username == null) { CYVELINApiHelper.Username = DEFAULT_CYVELIN_USER_NAME; }
            if (CYVELINApiHelper.Password == null) { CYVELINApiHelper.Password = DEFAULT_CYVELIN_PASSWORD; }

            // Get RestClient
            if (restClient == null)
            {
                // The client is created with the BaseUrl in effect at construction.
                restClient = new RestClient(CYVELINApiHelper.BaseUrl);
            }
        }

        /// <summary>
        /// Reads the reply member of the response and re-parses its text as an object. It returns
        /// that object's object member only when the member's id equals expectedBadgeNumber. For
        /// example, asking for 1234 and receiving id 1235, or an object with no id, yields null. A
        /// body that is not JSON, or that lacks a reply member, throws instead of returning null.
        /// </summary>
        private JObject ParseAndCheckObject(IRestResponse response, int expectedBadgeNumber)
        {
            JObject obj = JObject.Parse(response.Content);
            var r = JObject.Parse(obj["reply"].ToString());
            JObject result = null;

            if (r.ContainsKey("object") && !string.IsNullOrEmpty(r["object"].ToString()))
            {
                result = (JObject)r["object"];
            }

            if (result != null)
            {
                // The ContainsKey check short-circuits, so int.Parse runs only when an id exists;
                // a non-numeric id still makes int.Parse throw.
                if (!result.ContainsKey("id") || int.Parse(result["id"].ToString()) != expectedBadgeNumber)
                {
                    // ignore object if id doesn't match expected
                    result = null;
                }
            }

            return result;
        }

        /// <summary>
        /// Establish connection to CYVELIN
        /// </summary>
        /// <param name="sErr">Buffer that captures any error messages generated</param>
        /// <returns>BooleanStatus, TRUE == SUCCESS</returns>
        public bool Login(ref string sErr)
        {
            // result starts true and becomes false only when a setting is null; every other
            // failure below returns false directly.
            bool result = true;

            if (CYVELINApiHelper.BaseUrl == null || CYVELINApiHelper.Password == null || CYVELINApiHelper.Username == null)
            {
                result = false;
            }

            // Initialize cookie container for restClient if it doesn't exists
            if (restClient.CookieContainer == null)
            {
                // The container must exist before the old cookies can be expired and the new one
                // stored at the end of Login.
                restClient.CookieContainer = new CookieContainer();
            }

            // Username and password are escaped as path segments, so a slash or space in them
            // cannot split the path. BaseUrl is concatenated as is and must end with a slash, as
            // the default does.
            string controllerPath = "JwtLookup/createJwt/" + Uri.EscapeDataString(CYVELINApiHelper.Username) + "/" + Uri.EscapeDataString(CYVELINApiHelper.Password) + "/xpressentryuser";
            string requestPath = CYVELINApiHelper.BaseUrl + controllerPath;

            RestRequest request = new RestRequest(requestPath, Method.GET);

            // Send request and get response
            IRestResponse response = restClient.Execute(request);

            // A body containing error, or any status other than 200, is reported as a connection
            // problem and returns at once. This is checked before the empty-array case.
            if (response.Content.Contains(CYVELIN_ERROR_RESPONSE) || response.StatusCode != HttpStatusCode.OK)
            {
                sErr = sErr + "Please check the server IP and try again.";
                return false;
            }

            // User doesn't exist or wrong password
            if (response.Content == CYVELIN_EMPTY_RESPONSE)
            {
                sErr = sErr + "Invalid username or password.";
                return false;
            }

            // A successful login body is a JSON array whose first element becomes the _Secure-Fgp
            // cookie value and whose second becomes the bearer token. An array with fewer than two
            // elements makes the indexing throw.
            var parsed = JArray.Parse(response.Content);

            CYVELINApiHelper.Cookie = "_Secure-Fgp=" + parsed[0];
            CYVELINApiHelper.Authorization = "Bearer " + parsed[1];

            // Update the header with new authorization token
            // Create new header with new token
            restClient.RemoveDefaultParameter("Authorization");
            // Removing the old default first keeps repeated logins from sending more than one
            // Authorization header.
            restClient.AddDefaultHeader("Authorization", CYVELINApiHelper.Authorization);

            // Clean up old cookies
            Uri uri = new Uri(CYVELINApiHelper.BaseUrl);
            foreach (Cookie cookie in restClient.CookieContainer.GetCookies(uri))
            {
                // Expiring every cookie the container holds for BaseUrl keeps a value from an
                // earlier login from being sent alongside the new one.
                cookie.Expired = true;
            }

            // Store new cookie in CookieContainer of restClient to be load automatically
            restClient.CookieContainer.SetCookies(new Uri(CYVELINApiHelper.BaseUrl), CYVELINApiHelper.Cookie);

            return result;
        }

        /// <summary>
        /// Check server connectivity 
        /// </summary>
        /// <param name="sErr">Buffer that captures any error messages generated</param>
        /// <returns>BooleanStatus, TRUE == SUCCESS</returns>
        public bool CheckConnection(ref string sErr)
        {
            // Get calendar
            JArray response = GetCalendars(ref sErr);

            // Check response
            if (response == null || !string.IsNullOrEmpty(sErr))
            {
                // Any text in sErr counts as failure, including text the caller passed in, because
                // GetCalendars only appends to the buffer.
                return false;
            }

            return true;
        }

        /// <summary>
        /// Get Badge Details by Badge Number
        /// </summary>
        /// <param name="badgeNumber">Badge Number</param>
        /// <returns>Badge details, null if not found</returns>
        public JObject GetBadgeDetails(int badgeNumber, ref string sErr)
        {
            string controllerPath = "XPressEntryLookup/getBadgeDetails";
            string requestPath = CYVELINApiHelper.BaseUrl + controllerPath;
            JObject result = null;

            RestRequest request = new RestRequest(requestPath, Method.GET);
            // The badge number goes in the badgeId query parameter, and ParseAndCheckObject then
            // discards any reply whose id differs from it.
            request.AddQueryParameter("badgeId", badgeNumber.ToString());

            // Send request and get response
            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                result = ParseAndCheckObject(response, badgeNumber);

                if (result == null)
                {
                    // Not-found overwrites sErr instead of appending, so the caller sees exactly
                    // NOT FOUND, unlike the HTTP failure branch below.
                    sErr = "NOT FOUND";
                }
            }
            else
            {
                // The status name and raw body are appended after whatever sErr already holds,
                // separated by a newline, and result stays null.
                sErr = sErr + response.StatusCode.ToString() + "\n" + response.Content;
            }

            return result;
        }

        /// <summary>
        /// Get Calendars
        /// </summary>
        /// <returns>Calendars, null on failure</returns>
        public JArray GetCalendars(ref string sErr)
        {
            // CheckConnection uses this call as its connectivity probe, so changing it changes
            // what counts as connected.
            string controllerPath = "XPressEntryLookup/getCalendars/";
            string requestPath = CYVELINApiHelper.BaseUrl + controllerPath;
            JArray result = null;

            RestRequest request = new RestRequest(requestPath, Method.GET);

            // Send request and get response
            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                result = ParseObjects(response);
            }
            else
            {
                sErr = sErr + response.StatusCode.ToString() + "\n" + response.Content;
            }

            return result;
        }

        /// <summary>
        /// Get Terminals
        /// </summary>
        /// <returns>Terminals, null on failure</returns>
        public JArray GetTerminals(ref string sErr)
        {
            // Same request shape as GetCalendars, differing only in the controller path.
            string controllerPath = "XPressEntryLookup/getTerminals/";
            string requestPath = CYVELINApiHelper.BaseUrl + controllerPath;
            JArray result = null;

            RestRequest request = new RestRequest(requestPath, Method.GET);

            // Send request and get response
            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                result = ParseObjects(response);
            }
            else
            {
                sErr = sErr + response.StatusCode.ToString() + "\n" + response.Content;
            }

            return result;
        }

        /// <summary>
        /// Get Time Ranges
        /// </summary>
        /// <returns>Time ranges, null on failure</returns>
        public JArray GetTimeRanges(ref string sErr)
        {
            // Same request shape as GetCalendars, differing only in the controller path.
            string controllerPath = "XPressEntryLookup/getTimeRanges/";
            string requestPath = CYVELINApiHelper.BaseUrl + controllerPath;
            JArray result = null;

            RestRequest request = new RestRequest(requestPath, Method.GET);

            // Send request and get response
            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                result = ParseObjects(response);
            }
            else
            {
                sErr = sErr + response.StatusCode.ToString() + "\n" + response.Content;
            }

            return result;
        }


        /// <summary>
        /// Handles the given transaction
        /// </summary>
        /// <param name="transaction">Badge or permit transaction</param>
        /// <param name="sErr">Buffer that captures any error messages generated</param>
        /// <returns>ACTIVITY_RESULT</returns>
        public ACTIVITY_RESULT ProcessTransaction(Transaction transaction, ref string sErr)
        {
            // ABORT is the fallback. A successful call takes CheckTransactionStatus's answer, and
            // only the timeout branch and the 401, 404 and 500 cases replace ABORT with UNKNOWN.
            ACTIVITY_RESULT result = ACTIVITY_RESULT.ACTIVITY_ABORT;

            // Create the controllerPath. Check if its a badgeTransaction or permitTransaction
            string controllerPath = "/XPressEntryLookup";
            // The exact runtime type is compared, so only a BadgeTransaction itself goes to
            // processBadgeTransaction. Every other Transaction, including any subclass of
            // BadgeTransaction, is posted to processPermitTransaction.
            if (transaction.GetType() == typeof(BadgeTransaction))
            {
                controllerPath = controllerPath + "/processBadgeTransaction";
            }
            else
            {
                controllerPath = controllerPath + "/processPermitTransaction";
            }


            // Trimming the trailing slash and starting controllerPath with one joins the path
            // correctly either way: a BaseUrl ending in jsonp/ or in jsonp both yield
            // jsonp/XPressEntryLookup/processBadgeTransaction.
            string requestPath = CYVELINApiHelper.BaseUrl.TrimEnd('/') + controllerPath;

            // Initialize request
            RestRequest request = new RestRequest(requestPath, Method.POST);

            // Append the transaction body
            string jsonTransaction = JsonConvert.SerializeObject(transaction);
            // The transaction is serialized by its runtime type, so the body's keys are the
            // lower-camel property names of Transaction plus those of its subclass.
            request.AddJsonBody(jsonTransaction, "application/json");


            // Send request and get response
            IRestResponse response = restClient.Execute(request);

            // Check response
            if (response.IsSuccessful)
            {
                result = CheckTransactionStatus(response, ref sErr);
            }
            else
            {
                // Timeouts are checked before the status switch, so they are reported as timeouts
                // whatever status code the failed response carries.
                if (response.ResponseStatus == ResponseStatus.TimedOut || response.ErrorException is TimeoutException)
                {
                    sErr = "Request timed out";
                    result = ACTIVITY_RESULT.ACTIVITY_UNKNOWN;
                }
                else
                {
                    // Every failure branch overwrites sErr rather than appending to it.
                    switch (response.StatusCode)
                    {
                        case HttpStatusCode.Unauthorized:
                            sErr = "Unauthorized, please validate username and password.";
                            result = ACTIVITY_RESULT.ACTIVITY_UNKNOWN;
                            break;
                        case HttpStatusCode.NotFound:
                            sErr = "Failed to find server, please validate the server IP";
                            result = ACTIVITY_RESULT.ACTIVITY_UNKNOWN;
                            break;
                        case HttpStatusCode.InternalServerError:
                            sErr = "Internal server error";
                            result = ACTIVITY_RESULT.ACTIVITY_UNKNOWN;
                            break;
                        default:
                            // Any other status keeps ABORT and passes the status name and body
                            // through.
                            sErr = response.StatusCode.ToString() +"\n" + response.Content;
                            result = ACTIVITY_RESULT.ACTIVITY_ABORT;
                            break;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Map card activity to a CYVELIN status
        /// </summary>
        /// <param name="obj">Card activity info</param>
        /// <returns>CYVELIN status for the activity</returns>
        public static CYVELINDataManager.CYVELINStatusID GetCyvelinStatusCode(ActivityData obj)
        {
            CYVELINDataManager.CYVELINStatusID statusResult;
            string notes = "";

            // Null or empty notes become an empty string, which falls to CARD_DENIED unless the
            // badge id is -1. Upper-casing makes the match case-insensitive, but the whole note
            // must equal the constant: Badge Expired gives CARD_DISABLED, while Badge expired
            // today gives CARD_DENIED.
            if (!string.IsNullOrEmpty(obj.notes))
            {
                notes = obj.notes.ToUpper();
            }

            // badge_id -1 takes priority over the notes, so a record with id -1 and notes BADGE
            // EXPIRED still yields CHAR_DNE.
            if (obj.badge_id == -1)
            {
                statusResult = CYVELINDataManager.CYVELINStatusID.CHAR_DNE;
            }
            // Card Denied (Expired Badge)
            else if (notes == EXPIRED)
            {
                statusResult = CYVELINDataManager.CYVELINStatusID.CARD_DISABLED;
            }
            // Card Denied (Time Not Valid)
            else if (notes == TIME)
            {
                statusResult = CYVELINDataManager.CYVELINStatusID.CARD_TIME_OUT;
            }
            // Default to Card Denied
            else
            {
                statusResult = CYVELINDataManager.CYVELINStatusID.CARD_DENIED;
            }

            return statusResult;
        }



        /// <summary>
        /// Get badges by page
        /// </summary>
        /// <returns>Badges, null on failure</returns>
        public JArray GetBadges(int currentPage, ref string sErr)
        {
            string controllerPath = "XPressEntryLookup/getPagedBadges";
            string requestPath = CYVELINApiHelper.BaseUrl + controllerPath;
            JArray result = null;

            RestRequest request = new RestRequest(requestPath, Method.GET);
            // Page and size go in the query string: page 3 with PageSize 100 sends page=3 and
            // itemsPerPage=100. PageSize is 0 until something assigns it.
            request.AddQueryParameter("page", currentPage.ToString());
            request.AddQueryParameter("itemsPerPage", CYVELINApiHelper.PageSize.ToString());

            // Send request and get response
            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                result = ParseObjects(response);
            }
            else
            {
                sErr = sErr + response.StatusCode.ToString() + "\n" + response.Content;
            }

            return result;
        }

        /// <summary>
        /// Get permits by page
        /// </summary>
        /// <returns>Permits, null on failure</returns>
        public JArray GetPermits(int currentPage, ref string sErr)
        {
            string controllerPath = "XPressEntryLookup/getPagedPermits";
            string requestPath = CYVELINApiHelper.BaseUrl + controllerPath;
            JArray result = null;

            RestRequest request = new RestRequest(requestPath, Method.GET);
            // Paging works as in GetBadges, against the permit endpoint and with the same shared
            // PageSize.
            request.AddQueryParameter("page", currentPage.ToString());
            request.AddQueryParameter("itemsPerPage", CYVELINApiHelper.PageSize.ToString());

            // Send request and get response
            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                result = ParseObjects(response);
            }
            else
            {
                sErr = sErr + response.StatusCode.ToString() + "\n" + response.Content;
            }

            return result;
        }
    }
}
