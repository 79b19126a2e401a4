/*
 * Body that Authenticate posts: the challenge key, the configured mandator and user, and a
 * lowercase hex SHA-1 response.
 */
using System.ComponentModel.DataAnnotations;

namespace mimevel.apiclient.spider.v3.authenticate.post
{
    public class Request
    {
        public string key { get; set; }

        public string mandator { get; set; }

        public string user { get; set; }

        public string response { get; set; }
    }
}
