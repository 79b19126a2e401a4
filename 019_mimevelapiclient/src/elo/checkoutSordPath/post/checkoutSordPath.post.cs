/*
 * Declares the request and response shapes for the checkoutSordPath call, where the request names
 * an object by string id and carries Ci, SordZ and Csi. Results nest three levels: a Result holds
 * sordPaths, each SordPath holds a list of Sord records, and each Sord in turn holds versions,
 * links, keys, ACL items, replication data and aspects.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.elo.checkoutSordPath.post
{
    /// <summary>
    /// objId is a string here, even though the id members of Sord are ints, so the id is given in
    /// text form.
    /// </summary>
    public class Request
    {
        public Ci ci { get; set; }
        public string objId { get; set; }
        public SordZ sordZ { get; set; }
        public Csi csi { get; set; }
    }

    /// <summary>
    /// Has the same members as the Ci class in checkoutDocMask, but the two are separate types, so
    /// a value of one cannot be assigned to the other.
    /// </summary>
    public class Ci
    {
        public string callId { get; set; }
        public string country { get; set; }
        public string language { get; set; }
        public string ticket { get; set; }
        public string timeZone { get; set; }
        public int options { get; set; }
    }

    public class Csi
    {
        /// <summary>
        /// A plain bool, so it is false unless set.
        /// </summary>
        public bool inclRefPaths { get; set; }
    }

    /// <summary>
    /// Wraps a single bset string instead of the getConstants types used by the checkoutSord and
    /// checkoutDocMask requests.
    /// </summary>
    public class SordZ
    {
        public string bset { get; set; }
    }

    public class Response
    {
        public Result result { get; set; }
    }

    public class AclItem
    {
        public int access { get; set; }
        public int id { get; set; }
        public string name { get; set; }
        public int type { get; set; }
        public List<AndGroup> andGroups { get; set; }
    }

    /// <summary>
    /// AdditionalProp1, AdditionalProp2 and AdditionalProp3 each hold members of all three types,
    /// so values can nest to any depth, and a chain ends where a member is null. The three share
    /// type, intValue, doubleValue, stringValue and displayData but are separate classes with no
    /// common base.
    /// </summary>
    public class AdditionalProp1
    {
        public AdditionalProp1 additionalProp1 { get; set; }
        public AdditionalProp2 additionalProp2 { get; set; }
        public AdditionalProp3 additionalProp3 { get; set; }
        public int type { get; set; }
        public int intValue { get; set; }
        public int doubleValue { get; set; }
        public string stringValue { get; set; }
        public string displayData { get; set; }
    }

    public class AdditionalProp2
    {
        public int type { get; set; }
        public int intValue { get; set; }
        public int doubleValue { get; set; }
        public string stringValue { get; set; }
        public string displayData { get; set; }
        public AdditionalProp1 additionalProp1 { get; set; }
        public AdditionalProp2 additionalProp2 { get; set; }
        public AdditionalProp3 additionalProp3 { get; set; }
    }

    public class AdditionalProp3
    {
        public int type { get; set; }
        public int intValue { get; set; }
        public int doubleValue { get; set; }
        public string stringValue { get; set; }
        public string displayData { get; set; }
        public AdditionalProp1 additionalProp1 { get; set; }
        public AdditionalProp2 additionalProp2 { get; set; }
        public AdditionalProp3 additionalProp3 { get; set; }
    }

    public class AndGroup
    {
        public string guid { get; set; }
        public int id { get; set; }
        public string name { get; set; }
    }

    /// <summary>
    /// Groups aspect values into three lists, one per AdditionalProp type; a Sord reaches them
    /// through its aspects member.
    /// </summary>
    public class Aspects
    {
        public List<AdditionalProp1> additionalProp1 { get; set; }
        public List<AdditionalProp2> additionalProp2 { get; set; }
        public List<AdditionalProp3> additionalProp3 { get; set; }
    }

    /// <summary>
    /// Flags and numeric settings of a Sord; the bool members are false and the ints zero when not
    /// set.
    /// </summary>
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

    /// <summary>
    /// One stored version of a document. Dates, size and time stamps are strings, so nothing is
    /// parsed or range-checked when they are assigned, while id, ownerId and both path ids are
    /// ints.
    /// </summary>
    public class DocVersion
    {
        public string accessDateIso { get; set; }
        public string comment { get; set; }
        public string createDateIso { get; set; }
        public bool deleted { get; set; }
        public string ext { get; set; }
        public string contentType { get; set; }
        public FileData fileData { get; set; }
        public string guid { get; set; }
        public int id { get; set; }
        public string md5 { get; set; }
        public bool milestone { get; set; }
        public int ownerId { get; set; }
        public string ownerName { get; set; }
        public int pathId { get; set; }
        public int pathId2 { get; set; }
        public string physPath { get; set; }
        public string previewUrl { get; set; }
        public string sig { get; set; }
        public string preview { get; set; }
        public string size { get; set; }
        public string tStamp { get; set; }
        public string updateDateIso { get; set; }
        public string uploadResult { get; set; }
        public string url { get; set; }
        public string version { get; set; }
        public bool workVersion { get; set; }
        public int encryptionSet { get; set; }
        public string fulltextContent { get; set; }
        public string deleteDateIso { get; set; }
        public int nbOfValidSignatures { get; set; }
        public string relativeFilePath { get; set; }
        public string tStampSync { get; set; }
    }

    /// <summary>
    /// The attachment version of a sord; it has the members of a document version.
    /// </summary>
    public class AttVersion : DocVersion
    {
    }

    /// <summary>
    /// Holds a content type, a data string and a Stream. That Stream is this namespace's own class
    /// with a streamId and a url, not a System.IO stream.
    /// </summary>
    public class FileData
    {
        public string contentType { get; set; }
        public string data { get; set; }
        public Stream stream { get; set; }
    }

    /// <summary>
    /// LinksComeIn and LinksGoOut have the same three members but are distinct types; Sord keeps
    /// them in two separate lists, linksComeIn and linksGoOut.
    /// </summary>
    public class LinksComeIn
    {
        public string id { get; set; }
        public string linkId { get; set; }
        public bool permanent { get; set; }
    }

    public class LinksGoOut
    {
        public string id { get; set; }
        public string linkId { get; set; }
        public bool permanent { get; set; }
    }

    /// <summary>
    /// data and displayData are two separate string lists, and nothing here ties their lengths
    /// together.
    /// </summary>
    public class ObjKey
    {
        public List<string> data { get; set; }
        public List<string> displayData { get; set; }
        public int id { get; set; }
        public string name { get; set; }
        public int objId { get; set; }
    }

    public class Path
    {
        public string guid { get; set; }
        public int id { get; set; }
        public string name { get; set; }
    }

    /// <summary>
    /// Gives a path twice, as an ordered list of Path entries and as a single string in
    /// pathAsString; the two members are independent.
    /// </summary>
    public class RefPath
    {
        public List<Path> path { get; set; }
        public string pathAsString { get; set; }
    }

    public class ReplName
    {
        public string TStamp { get; set; }
        public string desc { get; set; }
        public int id { get; set; }
        public int image { get; set; }
        public int mobile { get; set; }
        public string name { get; set; }
        public string TStampSync { get; set; }
        public int priority { get; set; }
    }

    /// <summary>
    /// dw and dwSync are int lists. findFirstSords declares the same shape as its own ReplSet with
    /// a nullable objId, which is a separate type.
    /// </summary>
    public class ReplSet
    {
        public List<int> dw { get; set; }
        public List<int> dwSync { get; set; }
        public int objId { get; set; }
        public string TStamp { get; set; }
        public string TStampSync { get; set; }
        public string combiGuid { get; set; }
    }

    /// <summary>
    /// Top of the result tree: sordPaths[i].sords[j] reaches one Sord, for example
    /// result.sordPaths[0].sords[0].name for the first Sord of the first path.
    /// </summary>
    public class Result
    {
        public List<SordPath> sordPaths { get; set; }
    }

    /// <summary>
    /// Same content as Response plus an exception string, so either class can hold a Result.
    /// </summary>
    public class Root
    {
        public Result result { get; set; }
        public string exception { get; set; }
    }

    /// <summary>
    /// The object record. Most ids are ints, but parentIds is a list of strings. Members ending in
    /// Iso and the TStamp members are strings. Three lock pairs exist side by side: lockId with
    /// lockName, lockIdSord with lockNameSord, and lockIdDoc with lockNameDoc.
    /// </summary>
    public class Sord
    {
        public string SReg { get; set; }
        public string TStamp { get; set; }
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
        public string IDateIso { get; set; }
        public string XDateIso { get; set; }
        public int access { get; set; }
        public List<AclItem> aclItems { get; set; }
        public string delDateIso { get; set; }
        public bool deleted { get; set; }
        public string desc { get; set; }
        public Details details { get; set; }
        public DocVersion docVersion { get; set; }
        public string hiddenText { get; set; }
        public List<LinksComeIn> linksComeIn { get; set; }
        public List<LinksGoOut> linksGoOut { get; set; }
        public string lockName { get; set; }
        public List<ObjKey> objKeys { get; set; }
        public string ownerName { get; set; }
        public List<string> parentIds { get; set; }
        public List<RefPath> refPaths { get; set; }
        public List<ReplName> replNames { get; set; }
        public ReplSet replSet { get; set; }
        public string maskName { get; set; }
        public AttVersion attVersion { get; set; }
        public string deleteDateIso { get; set; }
        public int lockIdSord { get; set; }
        public int lockIdDoc { get; set; }
        public string lockNameSord { get; set; }
        public string lockNameDoc { get; set; }
        public string TStampSync { get; set; }
        public string TStampAcl { get; set; }
        public string TStampAclSync { get; set; }
        public int deleteUser { get; set; }
        public Aspects aspects { get; set; }
        public int regionId { get; set; }
    }

    public class SordPath
    {
        public List<Sord> sords { get; set; }
    }

    public class Stream
    {
        public string streamId { get; set; }
        public string url { get; set; }
    }
}
