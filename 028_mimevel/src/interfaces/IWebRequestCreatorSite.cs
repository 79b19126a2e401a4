/*
 * Contract for creating web requests and HTTP clients, with a 60-second default client timeout,
 * and for fetching or posting strings or bytes; fetches default to GET and posts to POST, so any
 * other verb must be passed explicitly.
 */
using System.Net;
using System.Net.Http;

namespace mimevel.interfaces
{
    public interface IWebRequestCreatorSite
    {
        HttpWebRequest CreateHttp(string url);
        HttpClient CreateHttpClient(int timeoutsec = 60);
        string FetchString(string url, string method="GET");
        byte[] FetchBinary(string url, string method = "GET");
        string PostString(string url, string data, string method = "POST");
        byte[] PostBinary(string url, byte[] data, string method = "POST");
    }
}
