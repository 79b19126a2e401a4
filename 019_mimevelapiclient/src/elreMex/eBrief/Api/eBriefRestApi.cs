using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using mimevel.apiclient;
using Newtonsoft.Json;

namespace elreMex.eBrief.Api
{
    /// <summary>
    /// REST client of the eBrief service. Every call sends JSON to a path under the base URL, and
    /// every answer is the JSON envelope ResponseInfo; the bearer token is taken from the default
    /// headers of the HttpClient.
    /// </summary>
    public class eBriefRestApi
    {
        private readonly string baseUrl;
        private readonly HttpClient httpClient;

        public eBriefRestApi(string baseUrl, HttpClient httpClient)
        {
            this.baseUrl = baseUrl.TrimEnd('/');
            this.httpClient = httpClient;
        }

        public Task<ResponseInfo<ResultInfo>> JobsGETAsync(long id) => SendAsync<ResultInfo>(HttpMethod.Get, "jobs/" + id, null);

        public Task<ResponseInfo<ResultInfo>> JobsPOSTAsync(RequestProcessInfo body) => SendAsync<ResultInfo>(HttpMethod.Post, "jobs", body);

        /// <summary>
        /// Commits the job, or rolls it back when IsRollback is set.
        /// </summary>
        public Task<ResponseInfo<ResultInfo>> JobsPUTAsync(long id, StartProcessInfo body) => SendAsync<ResultInfo>(HttpMethod.Put, "jobs/" + id, body);

        public Task<ResponseInfo<ResultInfo>> JobsDELETE2Async(long id) => SendAsync<ResultInfo>(HttpMethod.Delete, "jobs/" + id, null);

        /// <summary>
        /// The documents of a job, or the one document with this id.
        /// </summary>
        public Task<ResponseInfo<ResultInfo>> DocsGETAsync(long id) => SendAsync<ResultInfo>(HttpMethod.Get, "docs/" + id, null);

        public Task<ResponseInfo<ResultInfo>> DocsDELETEAsync(RequestDocsIds body) => SendAsync<ResultInfo>(HttpMethod.Delete, "docs", body);

        public Task<ResponseInfo<FileResponseInfo>> FileWithMarkAsync(long id) => SendAsync<FileResponseInfo>(HttpMethod.Get, "docs/" + id + "/fileWithMark", null);

        /// <summary>
        /// Adds one PDF as a single file to the job; the answer lists the job with its files.
        /// </summary>
        public Task<ResponseInfo<ResultInfo>> SingleFilesAsync(long id, RequestProcessSimpleFileInfo body) => SendAsync<ResultInfo>(HttpMethod.Post, "jobs/" + id + "/singleFiles", body);

        public Task<ResponseInfo<ResultInfo>> ConfirmationAsync(RequestDocsIds body) => SendAsync<ResultInfo>(HttpMethod.Put, "docs/confirmation", body);

        public Task<ResponseInfo<ResultInfo>> EventsAsync(long id) => SendAsync<ResultInfo>(HttpMethod.Get, "docs/" + id + "/events", null);

        public Task<ResponseInfo<ResultInfo>> DistributionAsync(RequestJobIds body) => SendAsync<ResultInfo>(HttpMethod.Put, "jobs/distribution", body);

        /// <summary>
        /// A status other than success throws an APIClientException with the status code and the
        /// answer's text.
        /// </summary>
        private async Task<ResponseInfo<T>> SendAsync<T>(HttpMethod method, string path, object body)
        {
            using (var request = new HttpRequestMessage(method, baseUrl + "/" + path))
            {
                if (body != null)
                {
                    request.Content = new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");
                }
                using (var response = await httpClient.SendAsync(request).ConfigureAwait(false))
                {
                    string text = response.Content == null ? null : await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                    if (!response.IsSuccessStatusCode)
                    {
                        throw new APIClientException("eBrief " + method + " " + path + ": " + text, null, (int)response.StatusCode, Encoding.UTF8.GetBytes(text ?? ""), text);
                    }
                    return JsonConvert.DeserializeObject<ResponseInfo<T>>(text ?? "") ?? new ResponseInfo<T>();
                }
            }
        }
    }
}
