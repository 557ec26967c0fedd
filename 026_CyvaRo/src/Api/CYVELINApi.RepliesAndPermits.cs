/*
 * Calls the CYVELIN lookup endpoints through the shared restClient and unwraps the JSON inside the
 * "reply" object. Each public method builds a GET request on CYVELINApiHelper.BaseUrl and executes
 * it. On a failed HTTP call it appends the status code and body to the caller's sErr and returns a
 * neutral value (0 or null). On success, ParseReply is the shared step that the list, page-count
 * and transaction helpers use to reach their fields.
 */
using System.Net;
using Newtonsoft.Json.Linq;
using RestSharp;
using static Ralvaria.Models.modXPEModelDataTypes;

namespace CyvaRo.Api
{
    // Replies carry a "reply" object: "objects" for a page or list, "totalPages" for the paged lists, "object" for one
    // record (ParseAndCheckObject), "statusId" for a transaction.
    public partial class CYVELINApi
    {
        private static JObject ParseReply(IRestResponse response)
        {
            // The body is parsed, its "reply" token is turned back into text, and that text is
            // parsed again as an object, so a reply that is missing or is not a JSON object makes
            // this throw rather than return null.
            return JObject.Parse(JObject.Parse(response.Content)["reply"].ToString());
        }

        private JArray ParseObjects(IRestResponse response)
        {
            // A missing or non-array "objects" gives null here, not an empty array.
            return ParseReply(response)["objects"] as JArray;
        }

        private ACTIVITY_RESULT CheckTransactionStatus(IRestResponse response, ref string sErr)
        {
            JObject r = ParseReply(response);
            if ((string)r["statusId"] == CYVELIN_STATUS_ID_SUCCESS)
            {
                return ACTIVITY_RESULT.SUCCESS;
            }
            // Appends rather than replaces, so earlier messages in sErr are kept and the whole
            // reply is added for diagnosis.
            sErr = sErr + "Transaction refused: " + r.ToString();
            return ACTIVITY_RESULT.ACTIVITY_ABORT;
        }

        /// <returns>Pages of the paged badges (isAccess) or permits, 0 on failure</returns>
        public int GetTotalPages(bool isAccess, ref string sErr)
        {
            RestRequest request = new RestRequest(CYVELINApiHelper.BaseUrl + "XPressEntryLookup/" + (isAccess ? "getPagedBadges" : "getPagedPermits"), Method.GET);
            request.AddQueryParameter("page", "1");
            request.AddQueryParameter("itemsPerPage", CYVELINApiHelper.PageSize.ToString());
            IRestResponse response = restClient.Execute(request);
            if (!response.IsSuccessful)
            {
                sErr = sErr + response.StatusCode.ToString() + "\n" + response.Content;
                return 0;
            }
            // A missing or null "totalPages" also gives 0, so a caller sees the same result as for
            // a failed request.
            return (int?)ParseReply(response)["totalPages"] ?? 0;
        }

        /// <returns>Permit details, null if not found</returns>
        public JObject GetPermitDetails(int permitNumber, ref string sErr)
        {
            RestRequest request = new RestRequest(CYVELINApiHelper.BaseUrl + "XPressEntryLookup/getPermitDetails", Method.GET);
            request.AddQueryParameter("permitId", permitNumber.ToString());
            IRestResponse response = restClient.Execute(request);
            JObject result = null;
            if (response.IsSuccessful)
            {
                result = ParseAndCheckObject(response, permitNumber);
                if (result == null)
                {
                    // Here sErr is overwritten rather than appended to, so a caller can test for
                    // exactly "NOT FOUND".
                    sErr = "NOT FOUND";
                }
            }
            else
            {
                sErr = sErr + response.StatusCode.ToString() + "\n" + response.Content;
            }
            return result;
        }
    }
}
