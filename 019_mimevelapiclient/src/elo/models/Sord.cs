/*
 * Models a sord as a flat set of properties. Nested types hold its ACL entries, detail flags,
 * object keys, reference paths and replication set. None of the types has methods; they only hold
 * values. RefPath holds a list of Sord, so the type refers back to itself, and each Sord can also
 * carry a DocVersion from the same namespace. No property has an initializer, so every list and
 * nested object stays null until it is set.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.elo.models
{
    public class Sord
    {
        public string SReg { get; set; }
        public string TStamp { get; set; }
        /// <summary>
        /// The string acl and the aclItems list below are separate properties; the class does not
        /// keep them consistent with each other.
        /// </summary>
        public string acl { get; set; }
        public int att { get; set; }
        public int childCount { get; set; }
        public int doc { get; set; }
        public string guid { get; set; }
        public int histCount { get; set; }
        public int id { get; set; }
        public int info { get; set; }
        public int key { get; set; }
        public int kind { get; set; }
        public int lockId { get; set; }
        public int mask { get; set; }
        public string name { get; set; }
        public int ownerId { get; set; }
        public int parentId { get; set; }
        public int path { get; set; }
        public int type { get; set; }
        public int vtRep { get; set; }
        /// <summary>
        /// Dates are kept as strings, not parsed values, so any date comparison needs explicit
        /// parsing first.
        /// </summary>
        public string IDateIso { get; set; }
        public string XDateIso { get; set; }
        public int access { get; set; }
        public List<AclItem> aclItems { get; set; }
        public string delDateIso { get; set; }
        public bool deleted { get; set; }
        public string desc { get; set; }
        public Details details { get; set; }
        /// <summary>
        /// Nested inside Sord, so code outside the class refers to it as Sord.AclItem.
        /// </summary>
        public class AclItem
        {
            public int access { get; set; }
            public int id { get; set; }
            public string name { get; set; }
            public int type { get; set; }
        }

        public class Details
        {
            public int archivingMode { get; set; }
            public int encryptionSet { get; set; }
            public bool fulltext { get; set; }
            public int sortOrder { get; set; }
            public bool arcReplEnabled { get; set; }
            public bool fulltextDone { get; set; }
            public bool replRoot { get; set; }
            public bool linked { get; set; }
            public bool incomplete { get; set; }
            public bool limitedReleaseDocument { get; set; }
            public bool linkedPermanent { get; set; }
            public bool documentContainer { get; set; }
            public bool translateSordName { get; set; }
            public bool inheritAclDisabled { get; set; }
        }
        public DocVersion docVersion { get; set; }
        public string hiddenText { get; set; }
        /// <summary>
        /// Elements are typed only as object, so callers must inspect or cast them before use.
        /// </summary>
        public List<object> linksComeIn { get; set; }
        public List<object> linksGoOut { get; set; }
        public string lockName { get; set; }
        public List<ObjKey> objKeys { get; set; }
        public string ownerName { get; set; }
        /// <summary>
        /// These parent ids are strings, while parentId above is an int, so comparing them needs a
        /// conversion.
        /// </summary>
        public List<string> parentIds { get; set; }
        public List<RefPath> refPaths { get; set; }
        public class ObjKey
        {
            public List<string> data { get; set; }
            public int id { get; set; }
            public string name { get; set; }
            public int objId { get; set; }
        }

        public class RefPath
        {
            /// <summary>
            /// Each path element is a full Sord, so a reference path can nest sords to any depth.
            /// </summary>
            public List<Sord> path { get; set; }
            public string pathAsString { get; set; }
        }

        public List<object> replNames { get; set; }
        public ReplSet replSet { get; set; }
        public class ReplSet
        {
            public int objId { get; set; }
        }

        public string maskName { get; set; }
        /// <summary>
        /// These are separate from lockId above, and nothing in the class links their values.
        /// </summary>
        public int lockIdSord { get; set; }
        public int lockIdDoc { get; set; }
        public string lockNameSord { get; set; }
        public string lockNameDoc { get; set; }
        public string TStampSync { get; set; }
        public string TStampAcl { get; set; }
        public string TStampAclSync { get; set; }
        public int deleteUser { get; set; }
        public int regionId { get; set; }
    }
}
