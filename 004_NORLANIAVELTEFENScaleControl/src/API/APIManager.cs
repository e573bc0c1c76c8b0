/*
 * Fetches company and scale lists from a web API and turns the JSON replies into model lists.
 * GetCompanies and GetScales both go through SendAndReturnList. That method reads the API URL and
 * key from AppConfig, adds the key to the query string via AppendQSP, sends the request on a new
 * HttpClient, blocks until the body arrives and deserializes it as a JSON array. A failed status,
 * an empty config value or an unparsable reply ends in an exception rather than a partial result.
 */
using NORLANIA.VELTEFEN.ScaleControl.Config;
using NORLANIA.VELTEFEN.ScaleControl.Models;
using System.Diagnostics;
using System.Net.Http.Json;
using System.Text.Json;

namespace NORLANIA.VELTEFEN.ScaleControl.API
{
    public static class APIManager
    {
        public static List<Company> GetCompanies()
        {
            // A null lstResults throws here, while GetScales turns the same case into an empty
            // list.
            RequestResult<Company> companies = SendAndReturnList<Company>(HTTPVerb.Get, "Companys", "", null);
            if (companies.lstResults == null)
            {
                throw new Exception("Company List Did Not Return from API. Result: " + companies.strResults);
            }
            return companies.lstResults;
        }

        /// <summary>
        /// All scales are fetched and then filtered locally; with CompanyOid set, scales whose
        /// companyId is null or different are dropped, so a company with no scales yields an empty
        /// list.
        /// </summary>
        public static List<Scale> GetScales(Guid? CompanyOid)
        {
            RequestResult<Scale> scales = SendAndReturnList<Scale>(HTTPVerb.Get, "scales", "", null);
            if (scales.lstResults == null)
            {
                return new List<Scale>();
            }
            else
            {
                if (!CompanyOid.HasValue)
                    return scales.lstResults;
                else
                    return scales.lstResults.FindAll(x => x.companyId == CompanyOid.Value);
            }
        }

        /// <summary>
        /// Blocks the calling thread on both the send and the body read. The body must be a JSON
        /// array whose property names match T's property names exactly, since the serializer runs
        /// with default, case-sensitive options.
        /// </summary>
        private static RequestResult<T> SendAndReturnList<T>(HTTPVerb action, string ApiMethod, string qsParams, System.Net.Http.FormUrlEncodedContent? content) where T : class, new()
        {
            RequestResult<T> request = new RequestResult<T>();
            request.stopWatch = new Stopwatch();
            request.stopWatch.Start();

            configData cData = AppConfig.getConfigData();

            if (cData.apiUrl == "") throw new Exception("App Config Issue, API URL is missing. Assure the config.json file is located in the root-config folder is is properly formatted.");
            if (cData.apiKey == "") throw new Exception("App Config Issue, API KEU is missing. Assure the config.json file is located in the root-config folder is is properly formatted.");

            // The key is appended as is, without URL encoding.
            qsParams = AppendQSP(qsParams, "apikey", cData.apiKey);

            using (HttpClient client = new HttpClient())
            {
                client.BaseAddress = new Uri(cData.apiUrl);
                // The relative path is resolved against BaseAddress, so with an apiUrl ending in
                // "/api/" and ApiMethod "scales" the path becomes /api/scales; without the
                // trailing slash the last segment of apiUrl is replaced by scales.
                string url = ApiMethod + qsParams;
                Task<HttpResponseMessage> requestTask;
                if (action == HTTPVerb.Get)
                    requestTask = client.GetAsync(url);
                else
                    requestTask = client.PostAsync(url, content);

                requestTask.Wait();

                HttpResponseMessage response = requestTask.Result;
                if (response.IsSuccessStatusCode)
                {
                    Task<string> result = response.Content.ReadAsStringAsync();
                    result.Wait();
                    request.strResults = result.Result;
                    Trace.WriteLine(request.strResults);
                    if (request.strResults != null)
                    {
                        IList<T>? deserResults = JsonSerializer.Deserialize<IList<T>>(request.strResults);
                        if (deserResults != null)
                            request.lstResults = deserResults.ToList();
                        else
                            throw new Exception("Deserialization Failed. Returned Data: [" + request.strResults + "]");
                    }
                    else
                    {
                        throw new Exception("No Results Returned from API Call (NULL)");
                    }


                }
                else
                {
                    throw new Exception($"HTTP {action} Failed. Status: {response.StatusCode} - {response.ReasonPhrase}");
                }

            }

            // Reached only when nothing above threw; the elapsed time then covers config lookup,
            // request and parsing.
            if (request.stopWatch != null)
                if (request.stopWatch.IsRunning)
                    request.stopWatch.Stop();

            return request;
        }

        enum HTTPVerb
        {
            Get,
            Post
        }

        /// <summary>
        /// Starts the query string with ? when it is empty and joins later pairs with &amp;, e.g.
        /// "" becomes "?apikey=k" and "?a=1" becomes "?a=1&amp;apikey=k".
        /// </summary>
        private static string AppendQSP(string currentQSP, string parameterName, string parameterValue)
        {
            if (currentQSP.Length == 0)
                currentQSP += "?";
            else
                currentQSP += "&";
            currentQSP += parameterName + "=" + parameterValue;
            return currentQSP;
        }
    }

    /// <summary>
    /// Carries one call's outcome: the raw body in strResults, the parsed list in lstResults and
    /// the elapsed time in stopWatch.
    /// </summary>
    public class RequestResult<T>
    {
        public List<T>? lstResults { get; set; }
        public string? strResults { get; set; }
        public Stopwatch? stopWatch { get; set; }

        public RequestResult()
        {
        }
    }
}
