/*
 * Pool and pool-investor shapes; the post responses reuse the Pool and Investor models.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.cashlink.token.pool.post
{
    public class Request
    {
        public string name { get; set; }
    }

    public class Response : models.Pool
    {
    }
}

namespace mimevel.apiclient.cashlink.token.pool.investor.post
{
    public class Request
    {
        public string name { get; set; }
    }

    public class Response : models.Investor
    {
    }
}

namespace mimevel.apiclient.cashlink.token.pool.investor.get
{
    /// <summary>
    /// Derives from List of Investor, so a JSON array reply can be read straight into it.
    /// </summary>
    public class Response : List<models.Investor>
    {
    }
}

namespace mimevel.apiclient.cashlink.token.pool.investor.delete
{
    public class Response
    {
    }
}
