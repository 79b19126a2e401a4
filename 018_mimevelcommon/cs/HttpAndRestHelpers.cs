using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace mimevel.common.http
{
    /// <summary>
    /// Plain HttpWebRequest helpers for JSON REST services; bodies are sent and read as UTF-8.
    /// </summary>
    public class HttpAndRestHelpers
    {
        public static HttpWebRequest CreateHttpWebRequest(string url)
        {
            return (HttpWebRequest)WebRequest.Create(url);
        }

        /// <summary>Writes the body (if any) and returns the response; an error status throws WebException.</summary>
        public static HttpWebResponse SendRequest(HttpWebRequest request, string requestBody)
        {
            if (requestBody != null)
            {
                byte[] data = Encoding.UTF8.GetBytes(requestBody);
                request.ContentLength = data.Length;
                using (Stream stream = request.GetRequestStream())
                    stream.Write(data, 0, data.Length);
            }
            return (HttpWebResponse)request.GetResponse();
        }

        /// <summary>
        /// Sends the request and reads a JSON object answer as a dictionary (nested objects as
        /// dictionaries, arrays as lists, integers as Long); an empty or non-object answer gives null.
        /// </summary>
        public static Dictionary<string, object> SendRestfulRequest(HttpWebRequest request, string requestBody)
        {
            string body = ReadResponseBody(SendRequest(request, requestBody));
            if (string.IsNullOrWhiteSpace(body))
                return null;
            return ToPlainObject(JToken.Parse(body)) as Dictionary<string, object>;
        }

        private static object ToPlainObject(JToken token)
        {
            switch (token)
            {
                case JObject o:
                    return o.Properties().ToDictionary(p => p.Name, p => ToPlainObject(p.Value));
                case JArray a:
                    return a.Select(ToPlainObject).ToList();
                default:
                    return ((JValue)token).Value;
            }
        }

        /// <summary>The body as text, or null without a response.</summary>
        public static string ReadResponseBody(WebResponse response)
        {
            if (response == null)
                return null;
            using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                return reader.ReadToEnd();
        }

        public static JToken ReadRestfulResponseAsJson(HttpWebResponse response)
        {
            return JToken.Parse(ReadResponseBody(response));
        }

        public static string EncodeBase64(byte[] data)
        {
            return Convert.ToBase64String(data);
        }

        public static string encodeBase64(string text)
        {
            return EncodeBase64(Encoding.UTF8.GetBytes(text));
        }

        public static byte[] DecodeBase64(string base64)
        {
            return Convert.FromBase64String(base64);
        }

        public static string toJson(JObject json)
        {
            return json.ToString(Formatting.None);
        }
    }

    /// <summary>A response together with its JSON body as read by SendRestfulRequest.</summary>
    public class RestResponse
    {
        public HttpWebResponse response;
        public object json;

        public RestResponse(HttpWebResponse response, object json)
        {
            this.response = response;
            this.json = json;
        }
    }
}
