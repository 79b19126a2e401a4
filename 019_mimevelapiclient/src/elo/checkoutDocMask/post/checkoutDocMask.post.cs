/*
 * Declares the request and response shapes for the checkoutDocMask call. The request bundles call
 * context in Ci, a mask id as a string, and two values typed from the getConstants response. The
 * response carries a Result next to an exception string. AclItem and AdditionalProp1 describe
 * access entries and named properties.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.elo.checkoutDocMask.post
{
    /// <summary>
    /// Has no access modifier, so it is internal and can only be built inside this assembly, unlike
    /// the public classes beside it.
    /// </summary>
    class Request
    {
        public Ci ci { get; set; }
        public string maskId { get; set; }
        public mimevel.apiclient.elo.getConstants.post.Response.BSetSordZ docMaskZ { get; set; }
        public mimevel.apiclient.elo.getConstants.post.Response.BSet lockZ { get; set; }
    }

    public class Ci
    {
        public string callId { get; set; }
        public string country { get; set; }
        public string language { get; set; }
        public string ticket { get; set; }
        public string timeZone { get; set; }
        public int options { get; set; }
    }

    public class Response
    {
        public Result result { get; set; }

        public string exception { get; set; }
    }

    public class AclItem
    {
        public int access { get; set; }
        public int id { get; set; }
        public string name { get; set; }
        public int type { get; set; }
        public List<AndGroup> andGroups { get; set; }
    }

    public class AdditionalProp1
    {
        public string name { get; set; }
        public string displayName { get; set; }
        public string translationKey { get; set; }
        public int aspectId { get; set; }
        public Cardinality cardinality { get; set; }
        public string acl { get; set; }
        public List<AclItem> aclItems { get; set; }
        public bool regionInherit { get; set; }
    }
}
