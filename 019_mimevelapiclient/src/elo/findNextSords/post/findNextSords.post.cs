/*
 * Declares the findNextSords request with a searchId, a start index idx, a max count and a sordZ
 * string.
 */
using mimevel.apiclient.elo.checkoutSordPath.post;

namespace mimevel.apiclient.elo.findNextSords.post
{
    public class Request
    {
        /// <summary>
        /// Ci here is checkoutSordPath.post.Ci from the using directive; the CI class below differs
        /// in case and is a separate type.
        /// </summary>
        public Ci ci { get; set; }
        public string searchId { get; set; }
        public int idx { get; set; }
        public int max { get; set; }
        public string sordZ { get; set; }
    }

    public class CI
    {
        public string callId { get; set; }
        public string country { get; set; }
        public string language { get; set; }
        public string ticket { get; set; }
        public string timeZone { get; set; }
        public int options { get; set; }
    }
}
