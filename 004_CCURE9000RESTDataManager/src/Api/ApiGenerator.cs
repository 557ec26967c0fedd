/*
 * Wraps the CCURE REST API in static calls that share one base path, session id, page size, stored
 * login and RestClient. Callers set BasePath and PageSize first. AuthenticateLogin then posts the
 * credentials, keeps the returned session-id header and reports it through DMInstance. Each data
 * call rebuilds the shared client through CreateClient so the current session id travels as a
 * default header, sends JSON and deserializes the reply. Failed replies go through
 * HandleRequestError, which for lost-login responses logs in again with the stored credentials and
 * resends the same request once. ClearanceDoorsRequest is the body used to count clearance-door
 * pages.
 */
using System;
using System.Collections.Generic;
using System.Net;
using CCURE9000RESTDataManager.Model;
using RestSharp;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Threading;
using System.Linq;
using Ralvaria.Utilities;

namespace CCURE9000RESTDataManager.Api
{
    /// <summary>
    /// Request body for the PageCollection endpoint, serialized with these property names as they
    /// stand. The constructor asks for page 1 of the ClearanceDoors type at the current
    /// ApiGenerator.PageSize, so PageSize must be set before an instance is built for it to take
    /// effect.
    /// </summary>
    public class ClearanceDoorsRequest
    {
        // This is just a container class like Criteria.

        public string objectType { get; set; }
        public int pageSize { get; set; }
        public int pageNumber { get; set; }
        public string sortColumnName { get; set; }
        public string whereClause { get; set; }
        public string whereArgList { get; set; }
        public string propertyList { get; set; }
        public List<string> explicitPropertyList { get; set; }
        public bool exactMatch { get; set; }

        public ClearanceDoorsRequest()
        {
            objectType = "SoftwareHouse.NextGen.Common.SecurityObjects.ClearanceDoors";
            pageSize = ApiGenerator.PageSize;
            pageNumber = 1;
            explicitPropertyList = new List<string>();

            sortColumnName = null;
            whereClause = null;
            whereArgList = null;
            propertyList = null;
            explicitPropertyList = new List<string>();
        }
    }

    public class ApiGenerator
    {
        /// <summary>
        /// Guards AuthenticateLogin so only one thread logs in at a time; other threads wait for a
        /// session instead of logging in again.
        /// </summary>
        private static readonly object _lockObject = new object();

        #region properties
        /// <summary>
        /// Root address of the API. An empty value makes CreateClient do nothing and makes the
        /// login and check methods return early with sErr set.
        /// </summary>
        public static string BasePath { get; set; }
        /// <summary>
        /// Set by a real (non-test) login, cleared to empty by a failed real login, and sent as the
        /// session-id header by clients built after that.
        /// </summary>
        public static string SessionId { get; set; }
        /// <summary>
        /// Rows per page for object queries and page counting; ObjectTypePageCounter rejects zero.
        /// </summary>
        public static int PageSize { get; set; }
        /// <summary>
        /// Shared client replaced on each CreateClient call; data methods read it right after
        /// rebuilding it.
        /// </summary>
        private static RestClient client { get; set; }
        /// <summary>
        /// Credentials of the last real login, reused by RetryRequest to log in again after the
        /// session is lost.
        /// </summary>
        private static Model.Login loginObj { get; set; }
        /// <summary>
        /// Receives the new session id after each successful real login, so it must be set before
        /// such a login.
        /// </summary>
        public static CCURE9000RESTDataManager DMInstance { get; set; }

        #endregion

        #region authenticate

        /// <summary>
        /// Builds a fresh client each time rather than editing the shared one, so its session-id
        /// header matches the current SessionId. With authenticated false or no session the client
        /// goes out without that header. With an empty BasePath the previous client is kept, which
        /// is why callers also test client for null.
        /// </summary>
        public static void CreateClient(bool authenticated = true)
        {
            if (string.IsNullOrEmpty(BasePath))
                return;

            var new_client = new RestClient(BasePath);
            new_client.RemoveDefaultParameter("Accept");
            new_client.AddDefaultHeader("Accept", "application/json");
            new_client.RemoveDefaultParameter("session-id");  // Runtime error if new headers are added multiple times
            if (authenticated && !string.IsNullOrEmpty(SessionId))
            {
                new_client.AddDefaultHeader("session-id", SessionId);
            }

            if (new_client != null)
            {
                client = new_client;
            }               
        }

        /// <summary>
        /// Client with only the JSON Accept header, for the login and version calls that carry no
        /// session.
        /// </summary>
        private static RestClient NewUnauthenticatedClient()
        {
            var new_client = new RestClient(BasePath);
            new_client.RemoveDefaultParameter("Accept");
            new_client.AddDefaultHeader("Accept", "application/json");
            return new_client;
        }

        // returns true on successful session, false otherwise
        public static bool CheckActiveSession(ref string sErr)
        {
            // Returns true when no base path is set; AuthenticateLogin checks the base path
            // before waiting on this.
            if (string.IsNullOrEmpty(BasePath))
            {
                sErr = "CCURE REST API client not initialized. Please check settings.";
                return true;
            }

            // A licensing query under the current session, run on its own local client so the
            // shared one is untouched; any success status counts as a live session, and any
            // failure as none.
            string resource = "/api/Generic/IsCCURELicensed";
            var client = new RestClient(BasePath);
            client.AddDefaultHeader("session-id", SessionId);

            RestRequest request = new RestRequest(resource, Method.POST);
            IRestResponse response = client.Execute(request);

            return response.IsSuccessful;
        }
  
        /// <summary>
        /// Ends the given session, which need not be the stored SessionId; an empty key or base
        /// path sets sErr and still returns true.
        /// </summary>
        public static bool CCURELogout(ref string sErr, string sessionkey)
        {
            if (string.IsNullOrEmpty(BasePath) || string.IsNullOrEmpty(sessionkey))
            {
                sErr = "CCURE REST API client not initialized. Please check settings.";
                return true;
            }

            string resource = "/api/Authenticate/Logout";
            var client = new RestClient(BasePath);
            client.AddDefaultHeader("session-id", sessionkey);

            RestRequest request = new RestRequest(resource, Method.POST);
            IRestResponse response = client.Execute(request);

            return response.IsSuccessful;
        }

        /// <summary>
        /// Reachability test that needs no login: it posts to the version endpoint and reports true
        /// on any success status. On failure sErr gets either the transport error, with the
        /// WebException status when that is the exact exception type, or the HTTP status and body
        /// when the request reached the server.
        /// </summary>
        public static bool CheckVictorAlive(ref string sErr)
        {
            bool alive = false;
            if (string.IsNullOrEmpty(BasePath))
            {
                sErr = "Please provide a base path in order to check Victor status.";
                return alive;
            }

            string resource = "/api/Generic/Version";
            var client = NewUnauthenticatedClient();  // basic unauthenticated client
            RestRequest request = new RestRequest(resource, Method.POST);
            IRestResponse response = client.Execute(request);

            if (response.IsSuccessful)
            {
                alive = true;
            }
            else if (response.ErrorException != null)
            {
                if (typeof(WebException) == response.ErrorException.GetType())
                {
                    WebException error = (WebException)response.ErrorException;
                    sErr = "Connection error with status: " + error.Status + " and error: " + modGeneral.GetExceptionText(error, modGeneral.GetExceptionDepth.const_STANDARD);
                }
                else
                {
                    sErr = "Connection error: " + modGeneral.GetExceptionText(response.ErrorException, modGeneral.GetExceptionDepth.const_STANDARD);
                }
            }
            else
            {
                sErr = "Connection failed with status: " + response.StatusCode + " and content: " + response.Content;
            }
            return alive;
        }

        // authenticates login and stores the session id
        public static bool AuthenticateLogin(Model.Login loginObj, ref string sErr, bool temp)
        {
            // If another thread holds the lock, this thread does not log in itself. It polls
            // CheckActiveSession once a second for about 10 seconds and returns true as soon as a
            // session answers. Example: a caller arriving mid-login whose third poll succeeds
            // returns true after about 2 seconds of sleeping.
            if (Monitor.TryEnter(_lockObject) == false)
            {
                if (string.IsNullOrEmpty(BasePath))
                {
                    sErr = "Please provide a base path in order to log in.";
                    return false;
                }
                DateTime loginTimeOut = DateTime.UtcNow.AddSeconds(10);
                while (!CheckActiveSession(ref sErr)) // just check that we have session from another thread
                {
                    if (DateTime.UtcNow >= loginTimeOut)
                    {
                        sErr = "Timed out waiting for login.";
                        return false;
                    }
                    Thread.Sleep(1000);
                }
                return true;
            }

            // The lock is held from here on, so this early exit must release it itself; from the
            // try onward the finally block does that.
            if (string.IsNullOrEmpty(BasePath))
            {
                sErr = "Please provide a base path in order to log in.";
                Monitor.Exit(_lockObject);
                return false;
            }

            try
            {
                // A real login first ends the current session so that only the new one stays in
                // use. A test login (temp true) leaves the current session alone.
                if (!temp)
                {
                    if (!string.IsNullOrEmpty(SessionId))
                    {
                        CCURELogout(ref sErr, SessionId); // just log out before proceeding
                    }
                }

                string resource = "/api/Authenticate/Login";
            string loginObjects = JsonConvert.SerializeObject(loginObj);

            // Only real logins are remembered for RetryRequest. The credentials are stored before
            // the reply arrives, so they stay stored even if this login fails.
            if (!temp)
            {
                ApiGenerator.loginObj = loginObj;
            }
            var client = NewUnauthenticatedClient();  // basic unauthenticated client

            RestRequest request = new RestRequest(resource, Method.POST);
            request.AddJsonBody(loginObjects);
            IRestResponse loginResponse = client.Execute(request);

            if (loginResponse.IsSuccessful)
            {
                // The session id comes from a response header, not the body; a success status
                // without that header counts as a failed login.
                if (loginResponse.Headers.ToList().Find(x => x.Name == "session-id") == null)
                {
                    sErr = "No session-id header found in response.";
                    return false;
                }
                else
                {
                    var newSessionId = loginResponse.Headers.ToList().Find(x => x.Name == "session-id").Value.ToString();
                    // A test login only proves the credentials work. Its new session is logged out
                    // at once, and neither SessionId nor the data manager is changed.
                    if (!temp)
                    {
                        SessionId = newSessionId;
                        DMInstance.RaiseTableStateChangedFromDataManager("session_id", SessionId);
                    }
                    else
                    {
                        if(!string.IsNullOrEmpty(newSessionId))
                        { 
                        CCURELogout(ref sErr, newSessionId);
                        }
                    }
                    return true;
                }
            }
            else
            {
                // A failed login clears the stored session, unless it is a test login.
                if (!temp)
                {
                    SessionId = "";
                }
                // The message names the full address that refused the login, base path plus
                // resource.
                if (loginResponse.StatusCode == HttpStatusCode.Forbidden)
                {
                    sErr = "Forbidden endpoint at address: " + BasePath + request.Resource;
                }
                else if (loginResponse.ErrorException != null)
                {
                    if (typeof(WebException) == loginResponse.ErrorException.GetType())
                    {
                        WebException error = (WebException)loginResponse.ErrorException;
                        sErr = "Connection error with status: " + error.Status + " and error: " + modGeneral.GetExceptionText(error, modGeneral.GetExceptionDepth.const_STANDARD);
                    }
                    else
                    {
                        sErr = "Connection error: " + modGeneral.GetExceptionText(loginResponse.ErrorException, modGeneral.GetExceptionDepth.const_STANDARD);
                    }
                }
                else
                {
                    sErr = "Connection failed with status: " + loginResponse.StatusCode + " and content: " + loginResponse.Content;
                }
                return false;
            }
            }
            catch (Exception ex)
            {
                // Any exception inside the try, including one raised while notifying DMInstance,
                // becomes sErr and false; the finally block still releases the lock.
                sErr = "Exception in AuthenticateLogin: " + modGeneral.GetExceptionText(ex, modGeneral.GetExceptionDepth.const_STANDARD);
                return false;
            }
        finally
            {
                Monitor.Exit(_lockObject);
            }
        }

        #endregion

        #region object manipulation
        // provide support for our 4 main objects: door, person, clearance, journal.

        // typeName is what is stored in the DataTable, so for doors it is "Door", not the full type name
        public static int ObjectTypePageCounter(string typeName, string where, string lastModified, ref string sErr)
        {

            // -1 tells callers an error occurred; a valid result is zero or more pages.
            int pageCount = -1; // on error.

            if (String.IsNullOrEmpty(typeName) || PageSize == 0)
            {
                sErr = "Empty type or page size of zero";
                return pageCount;
            }

            // Clearance items are counted through the PageCollection endpoint. Page 1 is fetched
            // with the default request, and its first element carries TotalPages, the same element
            // GetClearanceDoors strips from page 1. A missing or null TotalPages leaves the result
            // at -1.
            if (typeName == "Clearance Item")
            {
                ClearanceDoorsRequest clearanceDoorsRequest = new ClearanceDoorsRequest();
                 
                string resource = "/api/v2/objects/PageCollection";
                string clearanceDoorsRequestObjects = JsonConvert.SerializeObject(clearanceDoorsRequest);
                RestRequest request = new RestRequest(resource, Method.POST);
                request.AddJsonBody(clearanceDoorsRequestObjects);
                // Rebuilt just before use so the request carries the current session id.
                CreateClient(true);
                IRestResponse clearanceDoorsResponse = client.Execute(request);
                JArray clearanceDoorsResponseObject = null;
                if (clearanceDoorsResponse.IsSuccessful)
                {
                    clearanceDoorsResponseObject = JsonConvert.DeserializeObject<JArray>(clearanceDoorsResponse.Content);
                }
                else
                {
                    clearanceDoorsResponseObject = HandleRequestError<JArray>(clearanceDoorsResponse, ref sErr, request);
                }

                if (clearanceDoorsResponseObject != null && clearanceDoorsResponseObject.HasValues && clearanceDoorsResponseObject.Count > 0)
                {
                    pageCount = modGeneral.NullToInteger(clearanceDoorsResponseObject[0]["TotalPages"], -1);
                }
                
            }
            else
            {

                // Other types ask the server only for a row count and divide it by PageSize,
                // rounding up. For example, 250 rows at PageSize 100 gives ceiling(2.5) = 3 pages,
                // and 0 rows gives 0 pages.
                Criteria criteria = new Criteria();
                criteria.Type = typeName;
                criteria.WhereClause = where;
                criteria.Count = true;
                var count = GetObjectsCount(criteria, ref sErr);
                if (count != -1) // no error
                {
                    pageCount = (int)Math.Ceiling((double)count / PageSize);
                }
            }

            return pageCount;
        }

        /// <summary>
        /// Fetches one page of objects of the given type, with the page size always taken from
        /// PageSize. A null currentPage leaves PageNumber out of the JSON, because Criteria omits
        /// default values. Returns null with sErr set on failure.
        /// </summary>
        public static JArray ObjectCollector(string objectName, int? currentPage, ref string sErr, bool load = false, string where = null, List<string> displayProps = null)
        {
            //New Method to collect the objects dynamically.
            Criteria criteria = new Criteria();
            criteria.Type = objectName;
            criteria.WhereClause = where;
            criteria.DisplayProperties = displayProps;
            criteria.PageSize = PageSize;
            criteria.PageNumber = currentPage;
            criteria.LoadCollection = load;
            criteria.Count = false;
            return GetObjects(criteria, ref sErr);
        }

        #endregion

        #region Utility

        /// <summary>
        /// Logs in again with the stored credentials as a real login, which replaces SessionId,
        /// then rebuilds the client so the resent request carries the new session header. The same
        /// RestRequest object is executed a second time. Messages are appended to sErr rather than
        /// replacing it.
        /// </summary>
        private static T RetryRequest<T>(RestRequest request, ref string sErr)
        {
            // Unauthorized means we lost login.
            // since we've verified that the address/server is reachable (we got the error) we can try relogging in
            T responseObj = default(T);
            try
            {
                if (AuthenticateLogin(loginObj, ref sErr, false))
                {
                    // login again and then resend request, we have a valid url
                    CreateClient(true);
                    IRestResponse retryResponse = client.Execute(request);

                    if (retryResponse.IsSuccessful)
                    {
                        responseObj = JsonConvert.DeserializeObject<T>(retryResponse.Content);
                    }
                    else
                    {
                        sErr = sErr + "Error Code: " + retryResponse.StatusCode + "\n" + retryResponse.Content;
                    }
                }
                else
                {
                    sErr = sErr + "Failed to login, please verify credentials, license, and that victorwebservice is running.";
                }
            }
            catch (Exception ex)
            {
                sErr = sErr + "Exception in retry request: " + modGeneral.GetExceptionText(ex, modGeneral.GetExceptionDepth.const_STANDARD);
                responseObj = default(T);
            }

            return responseObj;
        }

        /// <summary>
        /// Returns default(T) on any failure except a successful retry, so callers get null for
        /// objects and for nullable counts.
        /// </summary>
        public static T HandleRequestError<T>(IRestResponse response, ref string sErr, RestRequest request)
        {
            T responseObj = default(T);

            // There are three cases. A 401, or a 500/409 whose body mentions login, means the
            // session was lost and triggers one retry. An empty body with any other status points
            // to an unreachable server. Anything else reports the status and body. Example: a 409
            // whose body contains "login" is retried, while a 409 with other text is only
            // reported.
            if (response.StatusCode == HttpStatusCode.Unauthorized || // normal unauthorized
                ((response.StatusCode == HttpStatusCode.InternalServerError || response.StatusCode == HttpStatusCode.Conflict) // odd CCURE error
                && response.Content.Contains("login")))
            {
                responseObj = RetryRequest<T>(request, ref sErr);
            }
            else if (string.IsNullOrEmpty(response.Content))
            { // this might be network failure etc.
                sErr = sErr + "Error Code: " + response.StatusCode + "\nServer not found. Check the address and server status and try again.";
            }
            else
            {
                sErr = sErr + "Error Code: " + response.StatusCode + "\n" + response.Content;
            }

            return responseObj;
        }

        /// <summary>
        /// Fetches the CHUID format list with GET under the current session. The first element of
        /// the array is removed before returning; an empty array is returned as is.
        /// </summary>
        public static JArray GetCHUIDFormats(ref string sErr)
        {
            string resource = "/api/v2/CHUIDFormats";

            CreateClient();

            // Null only when no client was ever built, for example while BasePath has been empty
            // on every call.
            if (client == null)
            {
                sErr = "Not connected to CCURE";
                return null;
            }

            RestRequest request = new RestRequest(resource, Method.GET);
            IRestResponse response = client.Execute(request);

            JArray jarr = null;

            if (response.IsSuccessful)
            {
                jarr = JsonConvert.DeserializeObject<JArray>(response.Content);
            }
            else
            {
                jarr = HandleRequestError<JArray>(response, ref sErr, request);
            }

            if (jarr != null && jarr.Count >= 1)
            {
                jarr.RemoveAt(0);
            }

            return jarr;
        }

        /// <summary>
        /// Posts the journal criteria as JSON and returns the matching entries without the array's
        /// first element, or null on failure.
        /// </summary>
        public static JArray FindInJournal(JournalCriteria criteria, ref string sErr)
        {
            string resource = "/api/v2/Journal/FindInJournal";
            string jsonForm = JsonConvert.SerializeObject(criteria);

            CreateClient();

            if (client == null)
            {
                sErr = "Not connected to CCURE";
                return null;
            }

            RestRequest request = new RestRequest(resource, Method.POST);
            request.AddJsonBody(jsonForm);
            IRestResponse response = client.Execute(request);

            JArray jarr = null;
            if (response.IsSuccessful)
            {
                jarr = JsonConvert.DeserializeObject<JArray>(response.Content);
            }
            else
            {
                jarr = HandleRequestError<JArray>(response, ref sErr, request);
            }

            if (jarr != null && jarr.Count >= 1)
            {
                jarr.RemoveAt(0);
            }

            return jarr;
        }

        /// <summary>
        /// Shares the GetAllWithCriteria endpoint with GetObjects, but here the reply body is
        /// parsed as a single integer instead of an array. Returns -1 on any failure.
        /// </summary>
        public static int GetObjectsCount(Criteria criteria, ref string sErr)
        {
            int retCount = -1;
            CreateClient();

            if (client == null)
            {
                sErr = "Not connected to CCURE";
                return -1;
            }

            // Refused up front, because the reply is only read as an int when CountOnly is sent as
            // true.
            if (criteria.Count != true)
            {
                sErr = "Must set criteria count to true.";
                return retCount;
            }

            string resource = "/api/Objects/GetAllWithCriteria";
            string postData = JsonConvert.SerializeObject(criteria);
            RestRequest request = new RestRequest(resource, Method.POST);
            request.AddJsonBody(postData);
            IRestResponse response = client.Execute(request);
            if (response.IsSuccessful)
            {
                retCount = JsonConvert.DeserializeObject<int>(response.Content);
            }
            else
            {
                // The nullable type makes the error path's default null, which maps to -1; a plain
                // int would give 0 and look like an empty result.
                retCount = HandleRequestError<int?>(response, ref sErr, request) ?? -1;
            }

            return retCount;
        }

        /// <summary>
        /// Posts a Criteria as JSON and returns the reply array with no element removed; returns
        /// null with sErr set on failure.
        /// </summary>
        public static JArray GetObjects(Criteria criteria, ref string sErr)
        {
            CreateClient();

            if (client == null)
            {
                sErr = "Not connected to CCURE";
                return null;
            }

            string resource = "/api/Objects/GetAllWithCriteria";
            string postData = JsonConvert.SerializeObject(criteria);
            RestRequest request = new RestRequest(resource, Method.POST);
            request.AddJsonBody(postData);
            IRestResponse response = client.Execute(request);

            JArray jarr = null;
            if (response.IsSuccessful)
            {
                jarr = JsonConvert.DeserializeObject<JArray>(response.Content);
            }
            else
            {
                jarr = HandleRequestError<JArray>(response, ref sErr, request);
            }

            return jarr;
        }

        /// <summary>
        /// Asks the schema endpoint to build the property list for a type and returns only its
        /// PropertyList array; a failed call or a reply without that key gives null.
        /// </summary>
        public static JArray GetSchema(string classType, ref string sErr)
        {
            CreateClient();

            if (client == null)
            {
                sErr = "Not connected to CCURE";
                return null;
            }

            string resource = "/api/v2/schema";
            string postData = JsonConvert.SerializeObject(new { Type = classType, BuildPropertyList = true });
            RestRequest request = new RestRequest(resource, Method.POST);
            request.AddJsonBody(postData);
            IRestResponse response = client.Execute(request);

            JObject schemaResponseObject = null;
            if (response.IsSuccessful)
            {
                schemaResponseObject = JsonConvert.DeserializeObject<JObject>(response.Content);
            }
            else
            {
                schemaResponseObject = HandleRequestError<JObject>(response, ref sErr, request);
            }

            if (schemaResponseObject != null && schemaResponseObject.ContainsKey("PropertyList"))
            {
                // The property list is reparsed from its text so it comes back as a JArray.
                return JsonConvert.DeserializeObject<JArray>(schemaResponseObject["PropertyList"].ToString());
            }
            return null;
        }

        // technically you could use the class name and GetObjects but the big page size creates an error when we use EntityTypeName.ClearanceItems.
        // CCURE "prefers" the use of this path for clearance items.
        public static JArray GetClearanceDoors(int currentPage, List<string> lDisplayProperties, ref string sErr)
        {
            CreateClient();

            if (client == null)
            {
                sErr = "Not connected to CCURE";
                return null;
            }

            string resource = "/api/v2/objects/PageCollection";
            // Built as an anonymous object so the requested display properties go in propertyList
            // and whereArgList is sent as an empty array, with the page size taken from PageSize.
            var request_object = new { objectType = "SoftwareHouse.NextGen.Common.SecurityObjects.ClearanceDoors", sortColumnName = (string)null, explicitPropertyList = (object)null, propertyList = lDisplayProperties, whereClause = (string)null, pageSize = PageSize, pageNumber = currentPage, whereArgList = new object[] { } };
            string data = JsonConvert.SerializeObject(request_object);
            RestRequest request = new RestRequest(resource, Method.POST);
            request.AddJsonBody(data);
            IRestResponse response = client.Execute(request);

            JArray jarr = null;
            if (response.IsSuccessful)
            {
                jarr = JsonConvert.DeserializeObject<JArray>(response.Content);
            }
            else
            {
                jarr = HandleRequestError<JArray>(response, ref sErr, request);
            }

            // Only page 1 begins with that element, so later pages are returned whole;
            // ObjectTypePageCounter reads TotalPages from this same element.
            if (currentPage == 1 && jarr != null && jarr.Count >= 1)
            {
                // Remove header row.
                jarr.RemoveAt(0);
            }

            return jarr;
        }
        #endregion
    }
}
