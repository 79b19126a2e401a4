/*
 * Declares the findFirstSords request and response. A new Request starts with an empty FindInfo, a
 * limit of 100 and a fixed sordZ string, and callers fill one or more of FindInfo's criteria,
 * which are all null until set. For FindByESearch the initializers prebuild SearchParams, then a
 * QueryOperator set to "AND", then an empty QueryObject list, so query objects can be added
 * without null checks. The Response wraps a Root holding the matching Sord records, optional
 * full-text items, counts and a searchId, a name that also appears in the findNextSords request.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.elo.findFirstSords.post
{
    /// <summary>
    /// On a new Request, findInfo is non-null, max is 100, and sordZ lists four names separated by
    /// commas. Because max is nullable, it can be set to null instead of a number.
    /// </summary>
    public class Request
    {
        public FindInfo findInfo { get; set; } = new FindInfo();
        public int? max { get; set; } = 100;
        public string sordZ { get; set; } = "name,xDateIso,aclItems,objKeys";
    }

    /// <summary>
    /// AnyArray and Args share their members except anyArray, which is List&lt;object&gt; in
    /// AnyArray but List&lt;AnyArray&gt; in Args, so Args gives one typed nesting level and
    /// anything deeper is untyped.
    /// </summary>
    public class AnyArray
    {
        public int? type { get; set; }
        public bool? booleanValue { get; set; }
        public int? intValue { get; set; }
        public string longValue { get; set; }
        /// <summary>
        /// A plain double, so unlike the nullable members beside it, it is 0 rather than null when
        /// not set.
        /// </summary>
        public double doubleValue { get; set; }
        public string stringValue { get; set; }
        public ObjectValue objectValue { get; set; }
        public List<int> byteArray { get; set; }
        public List<object> anyArray { get; set; }
    }

    public class Args
    {
        public int? type { get; set; }
        public bool? booleanValue { get; set; }
        public int? intValue { get; set; }
        public string longValue { get; set; }
        public double doubleValue { get; set; }
        public string stringValue { get; set; }
        public ObjectValue objectValue { get; set; }
        public List<int> byteArray { get; set; }
        public List<AnyArray> anyArray { get; set; }
    }

    /// <summary>
    /// Describes one document mask line for FindForKeywordingRelation. Every value-type member is
    /// nullable, so an unset value stays null and is distinct from zero or false, and the two lists
    /// are null until created.
    /// </summary>
    public class DocMaskLine
    {
        public string comment { get; set; }
        public int? id { get; set; }
        public string key { get; set; }
        public int? maskId { get; set; }
        public int? max { get; set; }
        public int? min { get; set; }
        public string name { get; set; }
        public List<string> aclItems { get; set; }
        public bool? canEdit { get; set; }
        public int? editCol { get; set; }
        public int? editRow { get; set; }
        public int? editWidth { get; set; }
        public bool? hidden { get; set; }
        public int? labelCol { get; set; }
        public int? labelRow { get; set; }
        public bool? nextTab { get; set; }
        public bool? onlyBuzzwords { get; set; }
        public bool? postfixAsterix { get; set; }
        public bool? prefixAsterix { get; set; }
        public bool? readOnly { get; set; }
        public int? tabOrder { get; set; }
        public int? type { get; set; }
        public string externalData { get; set; }
        public bool? important { get; set; }
        public bool? notTokenized { get; set; }
        public bool? excludeFromISearch { get; set; }
        public bool? version { get; set; }
        public bool? translate { get; set; }
        public string acl { get; set; }
        public int? access { get; set; }
        public bool? disableWordWheel { get; set; }
        public string defaultValue { get; set; }
        public int? tabIndex { get; set; }
        public string serverScriptName { get; set; }
        public bool? inherit { get; set; }
        public bool? inheritFromParent { get; set; }
        public string nameTranslationKey { get; set; }
        public string commentTranslationKey { get; set; }
        public bool? valueArray { get; set; }
        public string validateExpression { get; set; }
        public bool? required { get; set; }
        public List<int> allowedMaskIdsForKeywordingRelation { get; set; }
    }

    /// <summary>
    /// DocMaskZ, LockZ and SearchMode each wrap a single bset string and are used by FindOptions;
    /// they are separate from the getConstants types that other requests use.
    /// </summary>
    public class DocMaskZ
    {
        public string bset { get; set; }
    }

    public class FindByAcl
    {
        public bool? distinctAcl { get; set; }
        public List<string> acls { get; set; }
    }

    /// <summary>
    /// Both members are created on construction, so searchParams.queryOperator is ready as soon as
    /// a FindByESearch exists. FindInfo leaves findByESearch null, so it has to be created first.
    /// </summary>
    public class FindByESearch
    {
        public SearchParams searchParams { get; set; } = new SearchParams();
        public SearchOptions searchOptions { get; set; } = new SearchOptions();
    }

    public class FindByFulltext
    {
        public string term { get; set; }
    }

    public class FindByFulltextCtrl
    {
        public string startTStamp { get; set; }
        public string endTStamp { get; set; }
        public bool? onlyDocs { get; set; }
        public string profileKeyPrefix { get; set; }
        public bool? reindex { get; set; }
    }

    /// <summary>
    /// Filter values are strings, including ids such as maskId, ownerId, pathId and lockId, while
    /// objKeys and maskIds take string lists.
    /// </summary>
    public class FindByIndex
    {
        public string delDateIso { get; set; }
        public string desc { get; set; }
        public string iDateIso { get; set; }
        public string maskId { get; set; }
        public string name { get; set; }
        public bool? exactName { get; set; }
        public List<string> objKeys { get; set; }
        public string ownerId { get; set; }
        public string xDateIso { get; set; }
        public string acl { get; set; }
        public string pathId { get; set; }
        public string kind { get; set; }
        public string lockId { get; set; }
        public List<string> maskIds { get; set; }
        public string deleteUser { get; set; }
        public string deleteDateIso { get; set; }
    }

    public class FindByNotes
    {
        public string term { get; set; }
        public int? type { get; set; }
    }

    public class FindByPreviewCtrl
    {
        public bool? previewAvailable { get; set; }
        public bool? previewError { get; set; }
        public List<string> fileExtensions { get; set; }
    }

    public class FindByRegisteredFunction
    {
        public string functionName { get; set; }
        public Args args { get; set; }
    }

    public class FindBySordHist
    {
        public List<string> histKeys { get; set; }
    }

    public class FindByType
    {
        public bool? typeDocuments { get; set; }
        public List<string> typeExtensions { get; set; }
        public List<int> typeIDs { get; set; }
        public List<string> typeNames { get; set; }
        public bool? typeStructures { get; set; }
    }

    public class FindByVersion
    {
        public string versionComment { get; set; }
        public string versionMD5 { get; set; }
        public string versionNumber { get; set; }
        public bool? workVersionOnly { get; set; }
    }

    public class FindChildren
    {
        public bool? mainParent { get; set; }
        public string parentId { get; set; }
        public int? endLevel { get; set; }
    }

    public class FindDirect
    {
        public string query { get; set; }
        public bool? searchInSordName { get; set; }
        public bool? searchInMemo { get; set; }
        public bool? searchInIndex { get; set; }
        public bool? searchInFulltext { get; set; }
        public bool? searchInNotes { get; set; }
        public bool? searchInVersions { get; set; }
    }

    public class FindForKeywordingRelation
    {
        public string filter { get; set; }
        public DocMaskLine docMaskLine { get; set; }
    }

    /// <summary>
    /// Every criterion is a reference type with no initializer, so each stays null until assigned,
    /// and a new Request therefore holds a FindInfo with no criteria at all.
    /// </summary>
    public class FindInfo
    {
        public FindByFulltext findByFulltext { get; set; }
        public FindDirect findDirect { get; set; }
        public FindByIndex findByIndex { get; set; }
        public FindByNotes findByNotes { get; set; }
        public FindBySordHist findBySordHist { get; set; }
        public FindByType findByType { get; set; }
        public FindByVersion findByVersion { get; set; }
        public FindChildren findChildren { get; set; }
        public FindOptions findOptions { get; set; }
        public FindByAcl findByAcl { get; set; }
        public FindByPreviewCtrl findByPreviewCtrl { get; set; }
        public FindByFulltextCtrl findByFulltextCtrl { get; set; }
        public FindByRegisteredFunction findByRegisteredFunction { get; set; }
        public FindLinks findLinks { get; set; }
        public FindByESearch findByESearch { get; set; }
        public FindForKeywordingRelation findForKeywordingRelation { get; set; }
    }

    public class FindLinks
    {
        public string objectId { get; set; }
    }

    /// <summary>
    /// searchId, totalCount and timeoutSeconds are plain values. lockZ, docMaskZ and searchMode use
    /// this namespace's bset wrappers, and replSet uses the local ReplSet with a nullable objId.
    /// </summary>
    public class FindOptions
    {
        public string escapeChar { get; set; }
        public bool? inclDeleted { get; set; }
        public List<string> objIds { get; set; }
        public string orderBy { get; set; }
        public string rangeDelimiter { get; set; }
        public ReplSet replSet { get; set; }
        public string reserved { get; set; }
        public string searchId { get; set; }
        public SearchMode searchMode { get; set; }
        public int? sortOrder { get; set; }
        public int? timeoutSeconds { get; set; }
        public int? totalCount { get; set; }
        public bool? evalCount { get; set; }
        public bool? onlyDeleted { get; set; }
        public string TStamp { get; set; }
        public string wildcards { get; set; }
        public LockZ lockZ { get; set; }
        public int? searchLifetimeSeconds { get; set; }
        public bool? excludeSummary { get; set; }
        public DocMaskZ docMaskZ { get; set; }
    }

    public class LockZ
    {
        public string bset { get; set; }
    }

    /// <summary>
    /// ObjectValue and SearchOptions have no members, so an instance carries no data of its own.
    /// </summary>
    public class ObjectValue
    {
    }

    /// <summary>
    /// operatorType starts as "AND" and queryObjectList starts empty, so until objects are added
    /// the operator has nothing to combine.
    /// </summary>
    public class QueryOperator
    {
        public string operatorType { get; set; } = "AND";
        public List<QueryObject> queryObjectList { get; set; } = new List<QueryObject>();
    }

    /// <summary>
    /// fieldType is typed object, so any value can be stored in it. value is created on
    /// construction, so q.value.value = "x" works on a new QueryObject without a null check.
    /// </summary>
    public class QueryObject
    {
        public string searchField { get; set; }
        public string indexFieldKey { get; set; }
        public object fieldType { get; set; }
        public QueryObjectValue value { get; set; } = new QueryObjectValue();
    }

    public class QueryObjectValue
    {
        public string value { get; set; }
    }

    public class ReplSet
    {
        public List<int> dw { get; set; }
        public List<int> dwSync { get; set; }
        public int? objId { get; set; }
        public string TStamp { get; set; }
        public string TStampSync { get; set; }
        public string combiGuid { get; set; }
    }

    public class SearchMode
    {
        public string bset { get; set; }
    }

    public class SearchOptions
    {
    }

    /// <summary>
    /// inclDeleted is an int? here, whereas FindOptions.inclDeleted is a bool?. queryOperator is
    /// created on construction.
    /// </summary>
    public class SearchParams
    {
        public string query { get; set; }
        public string searchIn { get; set; }
        public int? inclDeleted { get; set; }
        public QueryOperator queryOperator { get; set; } = new QueryOperator();
    }

    public class Response
    {
        public Root result { get; set; }

        /// <summary>
        /// One full-text match: a relevance int, two summary strings, untyped fieldNames, and the
        /// matched Sord of the shared models type.
        /// </summary>
        public class FulltextResultItem
        {
            public int relevance { get; set; }
            public string summaryFulltext { get; set; }
            public string summaryDesc { get; set; }
            public List<object> fieldNames { get; set; }
            public mimevel.apiclient.elo.models.Sord sord { get; set; }
        }

        /// <summary>
        /// Search outcome: sords uses the shared models Sord type, and count and estimatedCount are
        /// ints. searchId and moreResults sit beside them, and the findNextSords request has
        /// searchId, idx and max members.
        /// </summary>
        public class Root
        {
            public bool breakTimeout { get; set; }
            public bool breakTotalCount { get; set; }
            public bool moreResults { get; set; }
            public int count { get; set; }
            public int estimatedCount { get; set; }
            public string searchId { get; set; }
            public List<mimevel.apiclient.elo.models.Sord> sords { get; set; }
            public List<FulltextResultItem> fulltextResultItems { get; set; }
            public string dynamicFolder { get; set; }
        }
    }
}
