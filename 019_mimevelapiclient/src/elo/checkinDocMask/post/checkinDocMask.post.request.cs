/*
 * Describes the JSON body for a checkinDocMask call as plain settable classes. Request bundles the
 * call info (Ci), the mask definition (DocMask) and two bit-set wrappers (DocMaskZ, UnlockZ).
 * DocMask nests its field lines, ACL entries, detail flags, parent-mask links and aspect
 * associations, each as its own class declared here. No member has an initializer, so every
 * reference property, each list included, starts as null, and value types start at 0 or false;
 * callers must fill in whatever the server needs.
 */
using System.Collections.Generic;


namespace mimevel.apiclient.elo.checkinDocMask.post
{
	/// <summary>
	/// Under default serializer naming the four property names are the JSON keys, so renaming one
	/// changes the payload.
	/// </summary>
	public class Request
	{
		public Ci ci { get; set; } 
		public DocMask docMask { get; set; } 
		public DocMaskZ docMaskZ { get; set; } 
		public UnlockZ unlockZ { get; set; } 
	}


	/// <summary>
	/// One access-control entry; it has the same five members as DocAclItem, yet the two are
	/// separate types, so moving an entry between the lists means copying it member by member.
	/// </summary>
	public class AclItem
	{
		public int access { get; set; }
		public int id { get; set; }
		public string name { get; set; } 
		public int type { get; set; }
		public List<AndGroup> andGroups { get; set; } 
	}


	/// <summary>
	/// AdditionalProp1, AdditionalProp2 and AdditionalProp3 carry identical members; only the slot
	/// they fill in AspectAssocs or LocalAspectAssocs tells them apart.
	/// </summary>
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


	public class AdditionalProp2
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


	public class AdditionalProp3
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


	public class AndGroup
	{
		public string guid { get; set; } 
		public int id { get; set; }
		public string name { get; set; } 
	}


	public class AspectAssocs
	{
		public AdditionalProp1 additionalProp1 { get; set; } 
		public AdditionalProp2 additionalProp2 { get; set; } 
		public AdditionalProp3 additionalProp3 { get; set; } 
	}


	/// <summary>
	/// Holds four independent strings, one per cardinality name, instead of a single enum value;
	/// nothing here stops more than one from being set.
	/// </summary>
	public class Cardinality
	{
		public string OPTIONAL { get; set; } 
		public string MANDATORY { get; set; } 
		public string MANDATORY_MANY { get; set; } 
		public string OPTIONAL_MANY { get; set; } 
	}


	/// <summary>
	/// Per-call context sent with the request; options is a plain int, so it holds 0 unless set.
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


	/// <summary>
	/// None of these flags or numbers can be null, so an unset flag reads false and an unset number
	/// reads 0, the same as choosing those values on purpose.
	/// </summary>
	public class Details
	{
		public int archivingMode { get; set; }
		public int encryptionSet { get; set; }
		public bool fulltext { get; set; }
		public int sortOrder { get; set; }
		public bool documentMask { get; set; }
		public bool searchMask { get; set; }
		public bool folderMask { get; set; }
		public bool createIndexPath { get; set; }
		public bool createIndexReferencesPaths { get; set; }
		public bool releaseDocument { get; set; }
		public bool documentContainer { get; set; }
		public bool translateSordName { get; set; }
		public bool enabledByParent { get; set; }
		public bool inheritAclDisabled { get; set; }
		public bool keywordingRelationAllowed { get; set; }
	}


	public class DocAclItem
	{
		public int access { get; set; }
		public int id { get; set; }
		public string name { get; set; } 
		public int type { get; set; }
		public List<AndGroup> andGroups { get; set; } 
	}


	/// <summary>
	/// The mask itself. lines holds the field definitions, aclItems and docAclItems are two
	/// separate ACL lists, and inheritFromMasks names parent masks by id. id and lockId are plain
	/// ints, so a mask built without setting id carries 0.
	/// </summary>
	public class DocMask
	{
		public string DAcl { get; set; } 
		public int DKind { get; set; }
		public int DPath { get; set; }
		public string TStamp { get; set; } 
		public string barcode { get; set; } 
		public int flowId { get; set; }
		public int id { get; set; }
		public string index { get; set; } 
		public string lifetime { get; set; } 
		public int lockId { get; set; }
		public string lockName { get; set; } 
		public string name { get; set; } 
		public string text { get; set; } 
		public string acl { get; set; } 
		public List<AclItem> aclItems { get; set; } 
		public Details details { get; set; } 
		public List<DocAclItem> docAclItems { get; set; } 
		public List<Line> lines { get; set; } 
		public string guid { get; set; } 
		public bool deleted { get; set; }
		public int flowId2 { get; set; }
		public string TStampSync { get; set; } 
		public string textTranslationKey { get; set; } 
		public string nameTranslationKey { get; set; } 
		public int dataOrganisation { get; set; }
		public int sordType { get; set; }
		/// <summary>
		/// A bare list of int mask ids, whereas inheritFromMasks wraps each parent id in an
		/// InheritFromMask object.
		/// </summary>
		public List<int> maskIdsForChildEntries { get; set; } 
		public string packageName { get; set; } 
		public List<InheritFromMask> inheritFromMasks { get; set; } 
		public AspectAssocs aspectAssocs { get; set; } 
		public LocalAspectAssocs localAspectAssocs { get; set; } 
		public string deletionDeadline { get; set; } 
	}


	/// <summary>
	/// DocMaskZ and UnlockZ each wrap one bset string; they share a shape but are distinct types,
	/// so one cannot be assigned to the other.
	/// </summary>
	public class DocMaskZ
	{
		public string bset { get; set; } 
	}


	public class InheritFromMask
	{
		public int parentMaskId { get; set; }
	}


	/// <summary>
	/// One field line of the mask, kept in DocMask.lines; allowedMaskIdsForKeywordingRelation is a
	/// list of ints like maskIdsForChildEntries and, like every list here, starts null.
	/// </summary>
	public class Line
	{
		public string comment { get; set; } 
		public int id { get; set; }
		public string key { get; set; } 
		public int maskId { get; set; }
		public int max { get; set; }
		public int min { get; set; }
		public string name { get; set; } 
		public List<AclItem> aclItems { get; set; } 
		public bool canEdit { get; set; }
		public int editCol { get; set; }
		public int editRow { get; set; }
		public int editWidth { get; set; }
		public bool hidden { get; set; }
		public int labelCol { get; set; }
		public int labelRow { get; set; }
		public bool nextTab { get; set; }
		public bool onlyBuzzwords { get; set; }
		public bool postfixAsterix { get; set; }
		public bool prefixAsterix { get; set; }
		public bool readOnly { get; set; }
		public int tabOrder { get; set; }
		public int type { get; set; }
		public string externalData { get; set; } 
		public bool important { get; set; }
		public bool notTokenized { get; set; }
		public bool excludeFromISearch { get; set; }
		public bool version { get; set; }
		public bool translate { get; set; }
		public string acl { get; set; } 
		public int access { get; set; }
		public bool disableWordWheel { get; set; }
		public string defaultValue { get; set; } 
		public int tabIndex { get; set; }
		public string serverScriptName { get; set; } 
		public bool inherit { get; set; }
		public bool inheritFromParent { get; set; }
		public string nameTranslationKey { get; set; } 
		public string commentTranslationKey { get; set; } 
		public bool valueArray { get; set; }
		public string validateExpression { get; set; } 
		public bool required { get; set; }
		public List<int> allowedMaskIdsForKeywordingRelation { get; set; } 
	}


	/// <summary>
	/// Has the same three slots as AspectAssocs but is a separate class, so values must be copied
	/// across rather than reassigned.
	/// </summary>
	public class LocalAspectAssocs
	{
		public AdditionalProp1 additionalProp1 { get; set; } 
		public AdditionalProp2 additionalProp2 { get; set; } 
		public AdditionalProp3 additionalProp3 { get; set; } 
	}


	public class UnlockZ
	{
		public string bset { get; set; } 
	}
}
