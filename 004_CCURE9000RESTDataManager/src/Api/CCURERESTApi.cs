/*
 * Wraps HTTP calls to a CCURE REST service through one RestClient built from the shared
 * ApiGenerator base path and session id. When no base path is set the client stays null, and each
 * request method then fills sErr and returns false, null or -1 without contacting the server. A
 * successful login stores the returned session-id in ApiGenerator and as a default header, so
 * later calls on the same instance carry it; logout removes that header again. Failed calls go
 * through GetRequestError, which appends the status code and response body to the caller's error
 * string.
 */
using System;
using System.Linq;
using CCURE9000RESTDataManager.Model;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;

namespace CCURE9000RESTDataManager.Api
{
    public class CCURERESTApi
    {
        /// <summary>
        /// Null when ApiGenerator.BasePath was empty at construction; every request method checks
        /// this first.
        /// </summary>
        private RestClient client;

        public CCURERESTApi()
        {
            if (String.IsNullOrEmpty(ApiGenerator.BasePath))
            {
                return;
            }
            this.client = new RestClient(ApiGenerator.BasePath);
            // A stored session id lets a new instance reuse an earlier login; without one, neither
            // the Accept nor the session-id header is set here.
            if (!String.IsNullOrEmpty(ApiGenerator.SessionId))
            {
                this.client.RemoveDefaultParameter("Accept");
                this.client.AddDefaultHeader("Accept", "application/json");
                this.client.RemoveDefaultParameter("session-id");
                this.client.AddDefaultHeader("session-id", ApiGenerator.SessionId);
            }
        }

        /// <summary>
        /// Returns true only when the call succeeds and a session-id header comes back; each false
        /// path sets sErr.
        /// </summary>
        public bool AuthenticateLogin(Login loginObj, ref string sErr)
        {
            if (this.client == null)
            {
                sErr = "CCURE REST API client not initialized. Please login.";
                return false;
            }
            var path = "/api/Authenticate/Login";
            var body = JsonConvert.SerializeObject(loginObj);
            var request = new RestRequest(path, Method.POST);
            request.AddJsonBody(body);
            var response = (IRestResponse)this.client.Execute(request);
            if (response.IsSuccessful)
            {
                // The session token is read from the response header named session-id, whatever
                // its position among the response headers.
                var sessionHeader = response.Headers.FirstOrDefault(h => String.Equals(h.Name, "session-id", StringComparison.OrdinalIgnoreCase));
                if (sessionHeader == null || sessionHeader.Value == null)
                {
                    sErr = "Login succeeded but no session-id header was returned.";
                    return false;
                }
                ApiGenerator.SessionId = sessionHeader.Value.ToString();
                // Removing before adding keeps a single session-id default header when logging in
                // again on the same instance.
                this.client.RemoveDefaultParameter("session-id");
                this.client.AddDefaultHeader("session-id", ApiGenerator.SessionId);
                return true;
            }
            // Cleared first because GetRequestError appends to sErr rather than replacing it.
            sErr = "";
            GetRequestError(response, ref sErr);
            return false;
        }

        public bool AuthenticateLogout(ref string sErr)
        {
            bool res = false;
            if (this.client == null)
            {
                sErr = "CCURE REST API client not initialized. Please login.";
                return false;
            }
            var path = "/api/Authenticate/Logout";
            var request = new RestRequest(path, Method.POST);
            var response = this.client.Execute(request);
            if (response.IsSuccessful)
            {
                // Only the header on this instance is dropped; ApiGenerator.SessionId keeps its
                // value, so an instance created afterwards would still send it.
                this.client.RemoveDefaultParameter("session-id");
                res = true;
            }
            else
            {
                GetRequestError(response, ref sErr);
            }
            return res;
        }

        /// <summary>
        /// An empty body is reported as an unreachable server, otherwise the body is appended; for
        /// example a 404 with body "x" appends "Error Code: NotFound" then a newline and "x".
        /// </summary>
        public void GetRequestError(IRestResponse response, ref string sErr)
        {
            if (String.IsNullOrEmpty(response.Content))
            {
                sErr = sErr + "Error Code: " + response.StatusCode + "\nServer not found. Check the address and server status and try again.";
                return;
            }
            sErr = sErr + "Error Code: " + response.StatusCode + "\n" + response.Content;
        }

        /// <summary>
        /// Uses the licensing endpoint as a probe: any successful status counts as logged in and
        /// the response body is not read.
        /// </summary>
        public bool CheckCCURELoggedIn(ref string sErr)
        {
            bool res = false;
            if (this.client == null)
            {
                sErr = "CCURE REST API client not initialized. Please login.";
                return false;
            }
            var path = "/api/Generic/IsCCURELicensed";
            var request = new RestRequest(path, Method.POST);
            var response = (IRestResponse)this.client.Execute(request);
            if (response.IsSuccessful)  //if logged in
            {
                res = true;
            }
            else
            {
                GetRequestError(response, ref sErr);
            }
            return res;
        }

        public JArray FindInJournal(JournalCriteria criteria, ref string sErr)
        {
            if (this.client == null)
            {
                sErr = "CCURE REST API client not initialized. Please login.";
                return null;
            }
            var path = "/api/v2/Journal/FindInJournal";
            var body = JsonConvert.SerializeObject(criteria);
            var request = new RestRequest(path, Method.POST);
            request.AddJsonBody(body);
            var response = (IRestResponse)this.client.Execute(request);
            if (response.IsSuccessful)
            {
                // REST API returns extra json line along with actual data, have to ignore it;
                JArray res = JsonConvert.DeserializeObject<JArray>(response.Content);
                // The first array element is dropped as the extra entry; a three-element response
                // returns two, while a successful response with zero or one element is treated as
                // an error and returns null.
                if (res.Count > 1)
                {
                    res.RemoveAt(0);
                }
                else
                {
                    GetRequestError(response, ref sErr);
                    return null;
                }
                return res;    
            }
            else
            {
                GetRequestError(response, ref sErr);
                return null;
            }
        }

        public int GetObjectsCount(Criteria criteria, ref string sErr)
        {
            // -1 marks failure, so it stays distinct from a genuine count of 0.
            int res = -1;
            if (this.client == null)
            {
                sErr = "CCURE REST API client not initialized. Please login.";
                return res;
            }
            string path = "/api/Objects/GetAllWithCriteria";
            // Count is compared with true, so both false and null fail here before any request is
            // sent.
            if (criteria.Count != true)
            {
                sErr = "Must set criteria count to true.";
                return res;
            }
            string body = JsonConvert.SerializeObject(criteria);
            RestRequest request = new RestRequest(path, Method.POST);
            request.AddJsonBody(body);
            IRestResponse response = (IRestResponse)this.client.Execute(request);
            if (response.IsSuccessful)
            {                
                // The response body must be a single JSON integer for this parse to work.
                res = JsonConvert.DeserializeObject<int>(response.Content);
            }
            else
            {
                GetRequestError(response, ref sErr);
            }
            return res;            
        }
        
        /// <summary>
        /// Same endpoint as GetObjectsCount but without the Count check; the body is parsed as an
        /// array, so criteria with Count set would return a number that does not parse as one.
        /// </summary>
        public JArray GetObjects(Criteria criteria, ref string sErr)
        {
            if (this.client == null)
            {
                sErr = "CCURE REST API client not initialized. Please login.";
                return null;
            }
            string path = "/api/Objects/GetAllWithCriteria";
            string body = JsonConvert.SerializeObject(criteria);
            RestRequest request = new RestRequest(path, Method.POST);
            request.AddJsonBody(body);
            IRestResponse response = (IRestResponse)this.client.Execute(request);
            if (response.IsSuccessful)
            {   
                // Returns the whole array as sent by the server; on failure the method returns
                // null with the reason in sErr.
                return JsonConvert.DeserializeObject<JArray>(response.Content);
            }
            else
            {
                GetRequestError(response, ref sErr);
                return null;
            }
        }
    }
}
