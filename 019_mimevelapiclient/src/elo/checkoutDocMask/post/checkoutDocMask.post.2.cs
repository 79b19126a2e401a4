/*
 * Declares the classes a checkoutDocMask reply is read into, with Result as the returned mask.
 * Result has the same members as DocMask in the checkinDocMask request, and the nested classes
 * here repeat that namespace's ones. Because they sit in a different namespace they are distinct
 * types, so sending a checked-out mask back means copying it member by member into the checkin
 * classes. No member has an initializer, so anything the deserializer never sets leaves references
 * null and numbers at 0 or false.
 */
using System.Collections.Generic;


namespace mimevel.apiclient.elo.checkoutDocMask.post
{
	/// <summary>
	/// AdditionalProp2 and AdditionalProp3 share one member list; only their slot in AspectAssocs
	/// or LocalAspectAssocs tells them apart.
	/// </summary>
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
	/// Four separate strings, one per cardinality name rather than an enum, so a reader has to
	/// check which of them are non-null.
	/// </summary>
	public class Cardinality
	{
		public string OPTIONAL { get; set; } 
		public string MANDATORY { get; set; } 
		public string MANDATORY_MANY { get; set; } 
		public string OPTIONAL_MANY { get; set; } 
	}


	/// <summary>
	/// Mask flags read from the server; they are non-nullable bools and ints, so a flag the reply
	/// leaves out reads false or 0, the same as one sent with that value.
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


	/// <summary>
	/// One document ACL entry; andGroups lists AndGroup objects, each with a guid, an id and a
	/// name.
	/// </summary>
	public class DocAclItem
	{
		public int access { get; set; }
		public int id { get; set; }
		public string name { get; set; } 
		public int type { get; set; }
		public List<AndGroup> andGroups { get; set; } 
	}


	/// <summary>
	/// Wraps a single parent mask id, so Result.inheritFromMasks is a list of objects, not of ints
	/// like maskIdsForChildEntries.
	/// </summary>
	public class InheritFromMask
	{
		public int parentMaskId { get; set; }
	}


	/// <summary>
	/// One field definition of the mask, delivered in Result.lines; its members match Line in the
	/// checkinDocMask namespace one for one, so copying it is a straight member-by-member
	/// assignment.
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


	public class LocalAspectAssocs
	{
		public AdditionalProp1 additionalProp1 { get; set; } 
		public AdditionalProp2 additionalProp2 { get; set; } 
		public AdditionalProp3 additionalProp3 { get; set; } 
	}


	/// <summary>
	/// The checked-out mask; lines, docAclItems and inheritFromMasks stay null when the reply lacks
	/// them, so check for null before iterating them.
	/// </summary>
	public class Result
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
		public List<int> maskIdsForChildEntries { get; set; } 
		public string packageName { get; set; } 
		public List<InheritFromMask> inheritFromMasks { get; set; } 
		public AspectAssocs aspectAssocs { get; set; } 
		public LocalAspectAssocs localAspectAssocs { get; set; } 
		public string deletionDeadline { get; set; } 
	}
}
