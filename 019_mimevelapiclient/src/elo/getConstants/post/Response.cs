/*
 * Holds the reply to a constants request as a tree of plain property bags. Response pairs a result
 * of type Root with an exception string, and Root holds one string plus one property per group
 * class; each group holds ints, one long, strings, lists or small selector objects. No class has a
 * method and no member has an initializer, so every value comes from whatever fills the object;
 * until then ints and longs read 0, and strings, lists and nested objects read null. A caller
 * reaches a value by walking from result through a Root property into a group, checking for null
 * at each step, since any missing level stops the walk with a NullReferenceException.
 */
using System.Collections.Generic;
using System.Linq;

namespace mimevel.apiclient.elo.getConstants.post
{
	/// <summary>
	/// Getting the constants from the server.
	/// </summary>
	public class Response
	{
		/// <summary>
		/// Entry point into the constants tree. Nothing in this class guarantees it is non-null, so
		/// check it, and exception, before reading any group through it.
		/// </summary>
		public Root		result{ get; set; }
		/// <summary>
		/// Error text as a plain string with no code attached. Nothing ties it to result: both,
		/// either or neither may be set, so a null here does not by itself prove that result is
		/// filled.
		/// </summary>
		public string	exception{ get; set; }

		/// <summary>
		/// Permission constants, all plain ints grouped by the FLAG_, FLAG2_, FLAGS_, FLAGS2_ and
		/// LUR_ prefixes. With no initializers, a value the payload leaves out reads 0 and cannot
		/// be told apart from a supplied 0.
		/// </summary>
		public class ACCESS
		{
			public int	FLAG_ADMIN{ get; set; }
			public int	FLAG_EDITCONFIG{ get; set; }
			public int	FLAG_EDITSTRUCTURE{ get; set; }
			public int	FLAG_EDITDOCS{ get; set; }
			public int	FLAG_CHANGEPW{ get; set; }
			public int	FLAG_CHANGEREV{ get; set; }
			public int	FLAG_SUBADMIN{ get; set; }
			public int	FLAG_EDITWF{ get; set; }
			public int	FLAG_STARTWF{ get; set; }
			public int	FLAG_DELDOC{ get; set; }
			public int	FLAG_DELSTRUC{ get; set; }
			public int	FLAG_SAPADMIN{ get; set; }
			public int	FLAG_IMPORT{ get; set; }
			public int	FLAG_EXPORT{ get; set; }
			public int	FLAG_EDITMASK{ get; set; }
			public int	FLAG_EDITSCRIPT{ get; set; }
			public int	FLAG_EDITDUEDATE{ get; set; }
			public int	FLAG_EDITSWL{ get; set; }
			public int	FLAG_DELREADONLY{ get; set; }
			public int	FLAG_EDITREPL{ get; set; }
			public int	FLAG_EDITACL{ get; set; }
			public int	FLAG_IGNOREACL{ get; set; }
			public int	FLAG_EDITSCAN{ get; set; }
			public int	FLAG_CHANGEMASK{ get; set; }
			public int	FLAG_EDITACT{ get; set; }
			public int	FLAG_CHANGEPATH{ get; set; }
			public int	FLAG_NOLOGIN{ get; set; }
			public int	FLAG_DELVERSION{ get; set; }
			public int	FLAG_AUTHOR{ get; set; }
			public int	FLAG_HASFILEACCESS{ get; set; }
			public int	FLAG_IS_OPTION_GROUP{ get; set; }
			/// <summary>
			/// Held as an int like every member of this class, so it carries at most 32 bits. Only
			/// INVALIDATECACHE.ALL in the whole tree is a long.
			/// </summary>
			public int	FLAG_ALL{ get; set; }
			/// <summary>
			/// Start of the FLAG2_ series, which runs to FLAG2_LAST and FLAG2_ALL. Like every
			/// member here these values are stored as received; the class never derives FLAG2_ALL
			/// or FLAG2_LAST from the others.
			/// </summary>
			public int	FLAG2_INTERACTIVE_LOGIN{ get; set; }
			public int	FLAG2_EXTEND_WORKFLOW_RIGHTS{ get; set; }
			public int	FLAG2_VISIBLE_USER{ get; set; }
			public int	FLAG2_IS_DMS_DESKTOP_USER{ get; set; }
			public int	FLAG2_SHOW_EXTRA_INFO{ get; set; }
			public int	FLAG2_VISIBLE_FEED_USER{ get; set; }
			public int	FLAG2_WF_CONTROLLER{ get; set; }
			public int	FLAG2_LIMITED_CLIENT{ get; set; }
			public int	FLAG2_ANALYTICS_DISCOVER{ get; set; }
			public int	FLAG2_ANALYTICS_VISUALIZE{ get; set; }
			public int	FLAG2_ANALYTICS_DASHBOARD_EDIT{ get; set; }
			public int	FLAG2_ANALYTICS_DASHBOARD_VIEW{ get; set; }
			public int	FLAG2_CAN_BE_SUBSTITUTED{ get; set; }
			public int	FLAG2_FUNCTIONAL_ROLE{ get; set; }
			public int	FLAG2_DESKTOP_CLIENT_PLUS{ get; set; }
			public int	FLAG2_LAST{ get; set; }
			public int	FLAG2_ALL{ get; set; }
			/// <summary>
			/// The FLAGS_ and FLAGS2_ members are separate stored values, not computed from the
			/// FLAG_ and FLAG2_ members above, so a change on one side is not reflected on the
			/// other.
			/// </summary>
			public int	FLAGS_NOT_TO_INHERIT{ get; set; }
			public int	FLAGS_NOT_TO_SUBSTITUTE{ get; set; }
			public int	FLAGS_EXCLUSIVE_FOR_GROUPS{ get; set; }
			public int	FLAGS2_NOT_TO_INHERIT{ get; set; }
			public int	FLAGS2_NOT_TO_SUBSTITUTE{ get; set; }
			/// <summary>
			/// The LUR_ members form their own group ending with LUR_ALL and LUR_NOTHING. If the
			/// payload omits LUR_NOTHING and a tested value is also missing, both read 0 and
			/// compare equal.
			/// </summary>
			public int	LUR_READ{ get; set; }
			public int	LUR_WRITE{ get; set; }
			public int	LUR_DELETE{ get; set; }
			public int	LUR_EDIT{ get; set; }
			public int	LUR_LIST{ get; set; }
			public int	LUR_PERMISSION{ get; set; }
			public int	LUR_ALL{ get; set; }
			public int	LUR_NOTHING{ get; set; }
		}

		/// <summary>
		/// Element type of ACLITEM.ACL_EVERYONE; it appears nowhere else in the tree. Each of its
		/// four members reads 0 or null when the matching key is missing.
		/// </summary>
		public class ACLEVERYONE
		{
			public int		access{ get; set; }
			public int 		id{ get; set; }
			public string	name{ get; set; }
			public int 		type{ get; set; }
		}

		/// <summary>
		/// ACL type numbers plus two forms of the everyone entry: a raw string and a list of
		/// ACLEVERYONE. Nothing here links the two forms, so they can disagree.
		/// </summary>
		public class ACLITEM
		{
			public int		TYPE_GROUP{ get; set; }
			public int		TYPE_USER{ get; set; }
			public int		TYPE_KEY{ get; set; }
			public int		TYPE_INHERIT{ get; set; }
			public int		TYPE_OWNER{ get; set; }
			public int		TYPE_PARTICIPANTS{ get; set; }
			/// <summary>
			/// Kept as one string; turning it into ACLEVERYONE items is not done in this class.
			/// </summary>
			public string	ACL_EVERYONE_RAW{ get; set; }
			/// <summary>
			/// Null, not empty, when the key is missing, so check it before iterating or reading
			/// Count.
			/// </summary>
			public List<ACLEVERYONE> ACL_EVERYONE{ get; set; }
		}

		/// <summary>
		/// Member-name strings with the mb prefix, ints with the ln prefix, and two selector
		/// objects. Most mb strings have an ln partner with the same suffix; mbDocVersion,
		/// mbWorkflow, mbHistory, mbRawType and mbChangeCounter have none.
		/// </summary>
		public class ACTION
		{
			public string	mbDocVersion{ get; set; }
			public string	mbWorkflow{ get; set; }
			public string	mbHistory{ get; set; }
			public string	mbAllMembers{ get; set; }
			/// <summary>
			/// A plain BSet exposes only its bset string. mbAll below is a BSetSordZ, which adds a
			/// sordZ selector that may be null even when bset is set.
			/// </summary>
			public BSet 	mbMin{ get; set; }
			public BSetSordZ mbAll{ get; set; }
			public string	mbGuid{ get; set; }
			public int 		lnGuid{ get; set; }
			public string	mbRawType{ get; set; }
			public string	mbFeedGuid{ get; set; }
			public int 		lnFeedGuid{ get; set; }
			public string	mbParentGuid{ get; set; }
			public int 		lnParentGuid{ get; set; }
			public string	mbUserGuid{ get; set; }
			public int 		lnUserGuid{ get; set; }
			public string	mbCreateDateIso{ get; set; }
			public int 		lnCreateDateIso{ get; set; }
			public string	mbUpdateDateIso{ get; set; }
			public int 		lnUpdateDateIso{ get; set; }
			public string	mbChangeCounter{ get; set; }
			public string	mbText{ get; set; }
			public int 		lnText{ get; set; }
			public string	mbDocVersionGuid{ get; set; }
			public int 		lnDocVersionGuid{ get; set; }
			public string	mbWorkflowGuid{ get; set; }
			public int 		lnWorkflowGuid{ get; set; }
			public string	mbTStamp{ get; set; }
			public int 		lnTStamp{ get; set; }
			public string	mbAcl{ get; set; }
			public int 		lnAcl{ get; set; }
			public string	mbTStampSync{ get; set; }
			public int 		lnTStampSync{ get; set; }
		}

		/// <summary>
		/// Three selectors, then mb strings and ln ints matched by suffix. mbReceiverId,
		/// mbSenderId, mbPrio, mbObjId and mbObjType have no ln partner, so code that expects an ln
		/// for every mb finds nothing for them.
		/// </summary>
		public class ACTIVITY
		{
			/// <summary>
			/// mbOnlyGuid and mbActivityAndObjectGuid are plain BSet, while mbAll is a BSetSordZ;
			/// only mbAll can carry a sordZ.
			/// </summary>
			public BSet 	mbOnlyGuid{ get; set; }
			public BSet 	mbActivityAndObjectGuid{ get; set; }
			public BSetSordZ mbAll{ get; set; }
			public string	mbGuid{ get; set; }
			public int 		lnGuid{ get; set; }
			public string	mbObjGuid{ get; set; }
			public int 		lnObjGuid{ get; set; }
			public string	mbTStamp{ get; set; }
			public int 		lnTStamp{ get; set; }
			public string	mbProject{ get; set; }
			public int 		lnProject{ get; set; }
			public string	mbRevVers{ get; set; }
			public int 		lnRevVers{ get; set; }
			public string	mbReceiverId{ get; set; }
			public string	mbSenderId{ get; set; }
			public string	mbPrio{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbDestination{ get; set; }
			public int 		lnDestination{ get; set; }
			public string	mbSentAtIso{ get; set; }
			public int 		lnSentAtIso{ get; set; }
			public string	mbSentMode{ get; set; }
			public int 		lnSentMode{ get; set; }
			public string	mbDueDateIso{ get; set; }
			public int 		lnDueDateIso{ get; set; }
			public string	mbBackAt{ get; set; }
			public int 		lnBackAt{ get; set; }
			public string	mbBackMode{ get; set; }
			public int 		lnBackMode{ get; set; }
			public string	mbComment{ get; set; }
			public int 		lnComment{ get; set; }
			public string	mbFileName{ get; set; }
			public int 		lnFileName{ get; set; }
			/// <summary>
			/// mbUd0 to mbUd9, each with lnUd0 to lnUd9, give ten numbered slots, 0 through 9. They
			/// are separate properties, not an array, so visiting all ten takes ten accesses, a
			/// switch on the index or reflection.
			/// </summary>
			public string	mbUd0{ get; set; }
			public int 		lnUd0{ get; set; }
			public string	mbUd1{ get; set; }
			public int 		lnUd1{ get; set; }
			public string	mbUd2{ get; set; }
			public int 		lnUd2{ get; set; }
			public string	mbUd3{ get; set; }
			public int 		lnUd3{ get; set; }
			public string	mbUd4{ get; set; }
			public int 		lnUd4{ get; set; }
			public string	mbUd5{ get; set; }
			public int 		lnUd5{ get; set; }
			public string	mbUd6{ get; set; }
			public int 		lnUd6{ get; set; }
			public string	mbUd7{ get; set; }
			public int 		lnUd7{ get; set; }
			public string	mbUd8{ get; set; }
			public int 		lnUd8{ get; set; }
			public string	mbUd9{ get; set; }
			public int 		lnUd9{ get; set; }
			public string	mbTransId{ get; set; }
			public int 		lnTransId{ get; set; }
			public string	mbObjId{ get; set; }
			public string	mbObjType{ get; set; }
			public string	mbTStampSync{ get; set; }
			public int 		lnTStampSync{ get; set; }
			public string	mbAllMembers{ get; set; }
		}

		/// <summary>
		/// Four option-name strings (SYSTEM, DEFAULT, REQUEST, NOTIFY) sit beside member strings.
		/// mbProject and mbOptValue have ln partners; mbOptions, mbMajor, mbMinor and mbAllMembers
		/// do not.
		/// </summary>
		public class ACTIVITYPROJECT
		{
			public string	mbOptions{ get; set; }
			public string	SYSTEM{ get; set; }
			public string	DEFAULT{ get; set; }
			public string	REQUEST{ get; set; }
			public string	NOTIFY{ get; set; }
			public string	mbProject{ get; set; }
			public int 		lnProject{ get; set; }
			public string	mbMajor{ get; set; }
			public string	mbMinor{ get; set; }
			public string	mbOptValue{ get; set; }
			public int 		lnOptValue{ get; set; }
			public string	mbAllMembers{ get; set; }
		}

		/// <summary>
		/// Three mode ints. If the payload leaves out both ON and OFF, each reads 0 and they
		/// compare equal, so a mode test against them only works once real values are filled in.
		/// </summary>
		public class ADMINMODE
		{
			public int 		ON{ get; set; }
			public int 		OFF{ get; set; }
			public int 		QUERY{ get; set; }
		}

		/// <summary>
		/// MASK ints, then event ints, then member strings. Of the mb strings here only mbMemo has
		/// an ln partner.
		/// </summary>
		public class ALERT
		{
			public int 		MASKALARM{ get; set; }
			public int 		MASKWV{ get; set; }
			public int 		MASKPOST{ get; set; }
			public int 		MASKWF{ get; set; }
			public int 		MASKSONST{ get; set; }
			public int 		MASKVERT{ get; set; }
			public int 		MASKWVEDMSG{ get; set; }
			public int 		MASKWVDELMSG{ get; set; }
			public int 		WVSEEN{ get; set; }
			public int 		WVDELETED{ get; set; }
			public int 		WVEDITED{ get; set; }
			public int 		POSTMOVE{ get; set; }
			public int 		WFSTART{ get; set; }
			public int 		WFARRIVED{ get; set; }
			public int 		MESSAGE{ get; set; }
			public int 		NEWVERT{ get; set; }
			public int 		DELVERT{ get; set; }
			public int 		REPLERR{ get; set; }
			public string	mbDest{ get; set; }
			public string	mbSource{ get; set; }
			public string	mbType{ get; set; }
			public string	mbObjId{ get; set; }
			public string	mbExtra1{ get; set; }
			public string	mbExtra2{ get; set; }
			public string	mbMemo{ get; set; }
			public int 		lnMemo{ get; set; }
			public string	mbTime{ get; set; }
			public string	mbAllMembers{ get; set; }
		}

		/// <summary>
		/// Type tags held as ints. Since they are properties, not constants, they cannot be used as
		/// case labels; matching a tag takes a chain of comparisons, and two tags both missing read
		/// 0 and match the same value.
		/// </summary>
		public class ANY
		{
			public int		TYPE_OBJECT{ get; set; }
			public int		TYPE_BOOLEAN{ get; set; }
			public int		TYPE_INT{ get; set; }
			public int		TYPE_LONG{ get; set; }
			public int		TYPE_DOUBLE{ get; set; }
			public int		TYPE_STRING{ get; set; }
			public int		TYPE_HANDLE{ get; set; }
			public int		TYPE_ARRAY_BYTE{ get; set; }
			public int		TYPE_ARRAY_ANY{ get; set; }
		}

		/// <summary>
		/// Two strings only, so nothing in this class has a default other than null.
		/// </summary>
		public class ARCHIVESTATISTICSOPTIONS
		{
			public string	mbMaxDocId{ get; set; }
			public string	mbMaxObjId{ get; set; }
		}

		/// <summary>
		/// Mode ints, DEFAULT and NONE among them. The lower-case dummy keeps that exact spelling,
		/// so a case-sensitive name mapping looks for a lower-case key.
		/// </summary>
		public class ARCHIVINGMODE
		{
			public int 		READWRITE{ get; set; }
			public int 		VERSION{ get; set; }
			public int 		READONLY{ get; set; }
			public int 		DEFAULT{ get; set; }
			public int 		NONE{ get; set; }
			public int 		dummy{ get; set; }
		}

		/// <summary>
		/// Each option can appear twice: as a bset-prefixed string and as an object whose own bset
		/// string holds the selector. WRITE_PASSWORD has no matching string, and NOTHING and
		/// PASSWORD use their own single-string classes rather than BSet, so they cannot be passed
		/// where a BSet is expected.
		/// </summary>
		public class CHECKINUSERS
		{
			public string	bsetNOTHING{ get; set; }
			public string	bsetWRITE{ get; set; }
			public string	bsetPASSWORD{ get; set; }
			public string	bsetNEW_USER{ get; set; }
			public NOTHING 	NOTHING{ get; set; }
			public PASSWORD PASSWORD{ get; set; }
			public BSet 	NEW_USER{ get; set; }
			public BSet 	WRITE{ get; set; }
			public BSet 	WRITE_PASSWORD{ get; set; }
		}

		/// <summary>
		/// Same two-form layout as CHECKINUSERS, plus _RAW objects with no string partner.
		/// bsetSESSION_INFO's object is named SESSION_USERS, and bsetSELECT_MASK, bsetMY_USERS and
		/// bsetEFFECTIVE_RIGHTS have no object form at all.
		/// </summary>
		public class CHECKOUTUSERS
		{
			public string	bsetNOTHING{ get; set; }
			public string	bsetBY_IDS{ get; set; }
			public string	bsetALL_USERS{ get; set; }
			public string	bsetALL_GROUPS{ get; set; }
			public string	bsetALL_USERS_AND_GROUPS{ get; set; }
			public string	bsetMEMBERS_OF_GROUP{ get; set; }
			public string	bsetUSERS_OF_GROUP{ get; set; }
			public string	bsetMEMBERS_OF_GROUP_RECURSIVE{ get; set; }
			public string	bsetUSERS_OF_GROUP_RECURSIVE{ get; set; }
			public string	bsetGROUPS_OF_MEMBER{ get; set; }
			public string	bsetGROUPS_OF_MEMBER_RECURSIVE{ get; set; }
			public string	bsetSESSION_INFO{ get; set; }
			public string	bsetSUBADMINS{ get; set; }
			public string	bsetMEMBERS_OF_ORGUNIT{ get; set; }
			public string	bsetUSERS_OF_SUBADMIN{ get; set; }
			public string	bsetUSERS_OF_SUPERIOR{ get; set; }
			public string	bsetUSERS_OF_SUPERIOR_OR_SUBADMIN{ get; set; }
			public string	bsetSELECT_MASK{ get; set; }
			public string	bsetMY_USERS{ get; set; }
			public string	bsetEFFECTIVE_RIGHTS{ get; set; }
			/// <summary>
			/// The object members here are typed BSet, NOTHING or one of the USERSOF, SESSIONUSERS
			/// and SUBADMINS classes. None of those classes derives from BSet, so generic handling
			/// has to treat each type on its own.
			/// </summary>
			public NOTHING 	NOTHING{ get; set; }
			public BSet 	BY_IDS{ get; set; }
			public BSet 	BY_IDS_RAW{ get; set; }
			public BSet 	ALL_USERS{ get; set; }
			public BSet 	ALL_USERS_RAW{ get; set; }
			public BSet 	ALL_GROUPS{ get; set; }
			public BSet 	ALL_GROUPS_RAW{ get; set; }
			public BSet 	ALL_USERS_AND_GROUPS{ get; set; }
			public BSet 	ALL_USERS_AND_GROUPS_RAW{ get; set; }
			public BSet 	MEMBERS_OF_GROUP{ get; set; }
			public BSet 	MEMBERS_OF_GROUP_RAW{ get; set; }
			/// <summary>
			/// USERS_OF_GROUP and its _RAW twin use two different classes with the same shape, so a
			/// value of one type cannot be assigned to the other.
			/// </summary>
			public USERSOFGROUP 	USERS_OF_GROUP{ get; set; }
			public USERSOFGROUPRAW 	USERS_OF_GROUP_RAW{ get; set; }
			public BSet 	MEMBERS_OF_GROUP_RECURSIVE{ get; set; }
			public BSet 	MEMBERS_OF_GROUP_RECURSIVE_RAW{ get; set; }
			public USERSOFGROUPRECURSIVE 	USERS_OF_GROUP_RECURSIVE{ get; set; }
			public USERSOFGROUPRECURSIVERAW USERS_OF_GROUP_RECURSIVE_RAW{ get; set; }
			public BSet 	GROUPS_OF_MEMBER{ get; set; }
			public BSet 	GROUPS_OF_MEMBER_RAW{ get; set; }
			public BSet 	GROUPS_OF_MEMBER_RECURSIVE{ get; set; }
			public BSet 	GROUPS_OF_MEMBER_RECURSIVE_RAW{ get; set; }
			/// <summary>
			/// SESSION_USERS and SESSION_USERS_RAW also use two separate classes, while the other
			/// _RAW selectors in this class are plain BSet.
			/// </summary>
			public SESSIONUSERS 	SESSION_USERS{ get; set; }
			public SESSIONUSERSRAW SESSION_USERS_RAW{ get; set; }
			public SUBADMINS 	SUBADMINS{ get; set; }
			public BSet 	MEMBERS_OF_ORGUNIT{ get; set; }
			public USERSOFSUBADMIN 	USERS_OF_SUBADMIN{ get; set; }
			public USERSOFSUPERIOR USERS_OF_SUPERIOR{ get; set; }
			public USERSOFSUPERIORORSUBADMIN USERS_OF_SUPERIOR_OR_SUBADMIN{ get; set; }
		}

		/// <summary>
		/// GUID_ strings and four int scope values (SORD_COLORS, INCLUSIVE_HIDDEN,
		/// INCLUSIVE_DELETED, ALL_COLORS) sit beside color member strings. mbDeleted, mbHidden,
		/// mbId, mbRGB, mbStatus and mbFlags have no ln partner.
		/// </summary>
		public class COLOR
		{
			public string	GUID_SYSTEM{ get; set; }
			public string	GUID_RED{ get; set; }
			public string	GUID_GREEN{ get; set; }
			public string	GUID_BLUE{ get; set; }
			public string	mbDeleted{ get; set; }
			public string	mbHidden{ get; set; }
			public int 		SORD_COLORS{ get; set; }
			public int 		INCLUSIVE_HIDDEN{ get; set; }
			public int 		INCLUSIVE_DELETED{ get; set; }
			public int 		ALL_COLORS{ get; set; }
			public string	mbId{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbRGB{ get; set; }
			public string	mbStatus{ get; set; }
			public string	mbGuid{ get; set; }
			public int 		lnGuid{ get; set; }
			public string	mbTStamp{ get; set; }
			public int 		lnTStamp{ get; set; }
			public string	mbTStampSync{ get; set; }
			public int 		lnTStampSync{ get; set; }
			public string	mbFlags{ get; set; }
			public string	mbPackageName{ get; set; }
			public int 		lnPackageName{ get; set; }
			public string	mbAllMembers{ get; set; }
		}

		/// <summary>
		/// Named file-kind strings, then member strings and two selectors. mbAll is a BSetSordZ and
		/// mbNoFileData a plain BSet, so only mbAll exposes sordZ.
		/// </summary>
		public class CONFIGFILE
		{
			public string	COLD{ get; set; }
			public string	ELO_SCRIPTS{ get; set; }
			public string	INIT_DATA{ get; set; }
			public string	POSTBOX{ get; set; }
			public string	CHECKOUT{ get; set; }
			public string	TEMPLATE{ get; set; }
			public string	VIEWER_POSTBOX{ get; set; }
			public string	mbName{ get; set; }
			public string	mbFileData{ get; set; }
			public string	mbLastModified{ get; set; }
			public string	mbSize{ get; set; }
			public string	mbUrl{ get; set; }
			public string	mbAllMembers{ get; set; }
			public BSetSordZ mbAll{ get; set; }
			public BSet 	mbNoFileData{ get; set; }
		}

		/// <summary>
		/// Eleven bset strings but only three object selectors (COPY, MOVE, REFERENCE). Every
		/// COPY_WITH_ option exists here only as a string.
		/// </summary>
		public class COPYSORD
		{
			public string	bsetMOVE{ get; set; }
			public string	bsetREFERENCE{ get; set; }
			public string	bsetCOPY{ get; set; }
			public string	bsetCOPY_WITH_CHILDREN{ get; set; }
			public string	bsetCOPY_WITH_DOCUMENTS{ get; set; }
			public string	bsetCOPY_WITH_DOCUMENT_VERSIONS{ get; set; }
			public string	bsetCOPY_WITH_ATTACHMENTS{ get; set; }
			public string	bsetCOPY_WITH_ATTACHMENT_VERSIONS{ get; set; }
			public string	bsetCOPY_WITH_NOTES_TYPE_NORMAL{ get; set; }
			public string	bsetCOPY_WITH_NOTES_TYPE_PERSONAL{ get; set; }
			public string	bsetCOPY_WITH_NOTES_TYPE_STAMP{ get; set; }
			public BSet 	COPY{ get; set; }
			public BSet 	MOVE{ get; set; }
			public BSet 	REFERENCE{ get; set; }
		}
		
		/// <summary>
		/// One int; a missing key reads 0.
		/// </summary>
		public class COUNTERINFO
		{
			public int 		lnName{ get; set; }
		}

		/// <summary>
		/// Two strings and one int limit. If MAX_LENGTH_ENCRYPTIONSET_NAME is missing it reads 0,
		/// so a test such as name.Length &lt;= MAX_LENGTH_ENCRYPTIONSET_NAME would then pass only
		/// an empty name.
		/// </summary>
		public class CRYPTINFO
		{
			public string	DELETE_SYSTEM_PART{ get; set; }
			public string	ENCRYPTION_VERSION_AES_V1{ get; set; }
			public int 		MAX_LENGTH_ENCRYPTIONSET_NAME{ get; set; }
		}

		/// <summary>
		/// The widest mix in the tree: GUID_ strings for built-in masks, member strings, two
		/// BSetSordZ selectors, DATA_ORGANISATION_ ints, a child-entry limit, then mb strings and
		/// ln ints. lnDeletionDeadline is declared at the end, far from mbDeletionDeadline, so pair
		/// members by suffix, not by position.
		/// </summary>
		public class DOCMASK
		{
			public string	GUID_BASIC{ get; set; }
			public string	GUID_EMAIL{ get; set; }
			public string	GUID_STRUCTURE_ELEMENT{ get; set; }
			public string	GUID_CONTACT{ get; set; }
			public string	GUID_FOLDER{ get; set; }
			public string	GUID_SEARCH{ get; set; }
			public string	GUID_ELOSCRIPTS{ get; set; }
			public string	GUID_USER_FOLDER{ get; set; }
			public string	GUID_MS_SHAREPOINT_DOCUMENT{ get; set; }
			public string	mbAcl{ get; set; }
			public int 		lnAcl{ get; set; }
			public string	mbAclItems{ get; set; }
			public string	mbMaskLines{ get; set; }
			public string	mbInheritFromMasks{ get; set; }
			public string	mbSortOrderNotArchivingMode{ get; set; }
			public string	mbDeletionDeadline{ get; set; }
			public string	mbAllMembers{ get; set; }
			public string	mbAspectAssocs{ get; set; }
			/// <summary>
			/// mbAll and mbOnlyLock are both BSetSordZ, so each can carry a bset and a nested
			/// sordZ.
			/// </summary>
			public BSetSordZ mbAll{ get; set; }
			public BSetSordZ mbOnlyLock{ get; set; }
			public string	mbDetails{ get; set; }
			public string	mbDocAclItems{ get; set; }
			public string	mbLines{ get; set; }
			public string	mbDeleted{ get; set; }
			/// <summary>
			/// Three DATA_ORGANISATION_ values stored as ints; mbDataOrganisation further down is a
			/// string, so comparing it with these needs a conversion.
			/// </summary>
			public int 		DATA_ORGANISATION_OBJKEYS{ get; set; }
			public int 		DATA_ORGANISATION_TABLE{ get; set; }
			public int 		DATA_ORGANISATION_ASPECT{ get; set; }
			/// <summary>
			/// An int limit. Missing, it reads 0, so a loop of the form i &lt;
			/// MAX_MASK_IDS_FOR_CHILD_ENTRIES never runs.
			/// </summary>
			public int 		MAX_MASK_IDS_FOR_CHILD_ENTRIES{ get; set; }
			public string	mbId{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbIndex{ get; set; }
			public int 		lnIndex{ get; set; }
			public string	mbBarcode{ get; set; }
			public int 		lnBarcode{ get; set; }
			public string	mbKey{ get; set; }
			public string	mbDPath{ get; set; }
			public string	mbDKind{ get; set; }
			public string	mbDKey{ get; set; }
			public string	mbLockId{ get; set; }
			public string	mbFlags{ get; set; }
			public string	mbFlowId{ get; set; }
			public string	mbDAcl{ get; set; }
			public int 		lnDAcl{ get; set; }
			public string	mbLifetime{ get; set; }
			public int 		lnLifetime{ get; set; }
			public string	mbText{ get; set; }
			public int 		lnText{ get; set; }
			public string	mbTStamp{ get; set; }
			public int 		lnTStamp{ get; set; }
			public string	mbRawPosInfo{ get; set; }
			public int 		lnRawPosInfo{ get; set; }
			public string	mbGuid{ get; set; }
			public int 		lnGuid{ get; set; }
			public string	mbStatus{ get; set; }
			public string	mbInternalAcl{ get; set; }
			public int 		lnInternalAcl{ get; set; }
			public string	mbFlowId2{ get; set; }
			public string	mbTStampSync{ get; set; }
			public int 		lnTStampSync{ get; set; }
			public string	mbTextTranslationKey{ get; set; }
			public int 		lnTextTranslationKey{ get; set; }
			public string	mbNameTranslationKey{ get; set; }
			public int 		lnNameTranslationKey{ get; set; }
			public string	mbDataOrganisation{ get; set; }
			public string	mbSordType{ get; set; }
			public string	mbRawMaskIdsForChildEntries{ get; set; }
			public int 		lnRawMaskIdsForChildEntries{ get; set; }
			public string	mbRawPosInfo2{ get; set; }
			public int 		lnRawPosInfo2{ get; set; }
			public string	mbRawPosInfo3{ get; set; }
			public int 		lnRawPosInfo3{ get; set; }
			public string	mbEncryptionSet{ get; set; }
			public string	mbPackageName{ get; set; }
			public int 		lnPackageName{ get; set; }
			/// <summary>
			/// Partner of mbDeletionDeadline, which is declared near the top of this class.
			/// </summary>
			public int 		lnDeletionDeadline{ get; set; }
		}
		

		/// <summary>
		/// Constants for one mask line: TYPE_ ints, ID_ ints paired with NAME_ strings, KEY_EMAIL_
		/// strings, ID range bounds, then member strings and ln ints.
		/// </summary>
		public class DOCMASKLINE
		{
			public string	mbType{ get; set; }
			public string	mbFlags{ get; set; }
			public string	mbAcl{ get; set; }
			public string	mbAllowedMaskIdsForKeywordingRelation{ get; set; }
			public int 		lnAcl{ get; set; }
			/// <summary>
			/// The leading underscore is part of the name, so any name-based lookup must include
			/// it.
			/// </summary>
			public int 		_TYPE_TYPE_ID{ get; set; }
			public int 		TYPE_TEXT{ get; set; }
			public int 		TYPE_DATE{ get; set; }
			public int 		TYPE_NUMBER{ get; set; }
			public int 		TYPE_AZ{ get; set; }
			public int 		TYPE_ISO_DATE{ get; set; }
			public int 		TYPE_LIST{ get; set; }
			public int 		TYPE_USER{ get; set; }
			public int 		TYPE_THES{ get; set; }
			public int 		TYPE_NUMBER_F0{ get; set; }
			public int 		TYPE_NUMBER_F1{ get; set; }
			public int 		TYPE_NUMBER_F2{ get; set; }
			public int 		TYPE_NUMBER_F4{ get; set; }
			public int 		TYPE_NUMBER_F6{ get; set; }
			public int 		TYPE_INTEGER{ get; set; }
			public int 		TYPE_LONG{ get; set; }
			public int 		TYPE_FLOAT{ get; set; }
			public int 		TYPE_DOUBLE{ get; set; }
			public int 		TYPE_DUMMY{ get; set; }
			public int 		TYPE_RELATION{ get; set; }
			public int 		DEFAULT{ get; set; }
			/// <summary>
			/// Each ID_ int and its NAME_ string come from two separate keys; nothing here checks
			/// that they refer to the same line. DOCKEY_VSL and DOCNAME_VSL follow the same split.
			/// </summary>
			public int 		ID_LINK{ get; set; }
			public string	NAME_LINK{ get; set; }
			public int 		ID_FILENAME{ get; set; }
			public string	NAME_FILENAME{ get; set; }
			public int 		DOCKEY_VSL{ get; set; }
			public string	DOCNAME_VSL{ get; set; }
			public int 		ID_MAINSCALE{ get; set; }
			public string	NAME_MAINSCALE{ get; set; }
			public int 		ID_PERSONALDATA_UID{ get; set; }
			public string	NAME_PERSONALDATA_UID{ get; set; }
			public int 		ID_PERSONALDATA_DELETEAT{ get; set; }
			public string	NAME_PERSONALDATA_DELETEAT{ get; set; }
			public string	KEY_EMAIL_FROM{ get; set; }
			public string	KEY_EMAIL_TO{ get; set; }
			public string	KEY_EMAIL_ENTRYID{ get; set; }
			public string	KEY_EMAIL_CC{ get; set; }
			public string	KEY_EMAIL_CONVERSATIONID{ get; set; }
			public string	KEY_EMAIL_POSTBOXPATH{ get; set; }
			/// <summary>
			/// Range bounds held as separate ints. A test like MIN_ID_RESERVED &lt;= id &amp;&amp;
			/// id &lt;= MAX_ID_RESERVED needs both supplied; with both missing it reduces to id ==
			/// 0.
			/// </summary>
			public int 		MAX_ID_DOCMASK_LINE{ get; set; }
			public int 		MAX_ID_VALUE_ARRAY{ get; set; }
			public int 		MIN_ID_RESERVED{ get; set; }
			public int 		MAX_ID_RESERVED{ get; set; }
			/// <summary>
			/// The hidden-value bounds behave the same way: if MIN_ID_HIDDEN_VALUE is set to 10 and
			/// MAX_ID_HIDDEN_VALUE is missing, the range 10 to 0 is empty and no id passes.
			/// </summary>
			public int 		MIN_ID_HIDDEN_VALUE{ get; set; }
			public int 		MAX_ID_HIDDEN_VALUE{ get; set; }
			public string	mbAclItems{ get; set; }
			public string	mbHidden{ get; set; }
			public string	mbNextTab{ get; set; }
			public string	mbOnlyBuzzwords{ get; set; }
			public string	mbPostfixAsterix{ get; set; }
			public string	mbPrefixAsterix{ get; set; }
			public string	mbReadOnly{ get; set; }
			public string	mbTabOrder{ get; set; }
			public string	mbTranslate{ get; set; }
			public string	mbImportant{ get; set; }
			public string	mbVersion{ get; set; }
			public string	mbMaskId{ get; set; }
			public string	mbId{ get; set; }
			public string	mbRawType{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbKey{ get; set; }
			public int 		lnKey{ get; set; }
			public string	mbMin{ get; set; }
			public string	mbMax{ get; set; }
			public string	mbLKey{ get; set; }
			public string	mbRawFlags{ get; set; }
			public string	mbComment{ get; set; }
			public int 		lnComment{ get; set; }
			public string	mbExternalData{ get; set; }
			public int 		lnExternalData{ get; set; }
			public string	mbInternalAcl{ get; set; }
			public int 		lnInternalAcl{ get; set; }
			public string	mbDefaultValue{ get; set; }
			public int 		lnDefaultValue{ get; set; }
			public string	mbTabIndex{ get; set; }
			public string	mbServerScriptName{ get; set; }
			public int 		lnServerScriptName{ get; set; }
			public string	mbNameTranslationKey{ get; set; }
			public int 		lnNameTranslationKey{ get; set; }
			public string	mbCommentTranslationKey{ get; set; }
			public int 		lnCommentTranslationKey{ get; set; }
			public string	mbValidateExpression{ get; set; }
			public int 		lnValidateExpression{ get; set; }
			public string	mbAllowedReferencedMaskIdsRaw{ get; set; }
			public int 		lnAllowedReferencedMaskIdsRaw{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Shares most member names with DOCMASKLINE, but adds the mbOnlyLock and mbAll selectors
		/// plus mbLockId, mbTStamp and mbTStampSync, and has none of the TYPE_, ID_ or KEY_
		/// constants. The two are unrelated types, so values cannot move between them by
		/// assignment.
		/// </summary>
		public class DOCMASKLINETEMPLATE
		{
			public string	mbType{ get; set; }
			public string	mbFlags{ get; set; }
			public string	mbAcl{ get; set; }
			public string	mbAllowedMaskIdsForKeywordingRelation{ get; set; }
			public BSetSordZ mbOnlyLock{ get; set; }
			public BSetSordZ mbAll{ get; set; }
			public int 		lnAcl{ get; set; }
			public string	mbAclItems{ get; set; }
			public string	mbHidden{ get; set; }
			public string	mbOnlyBuzzwords{ get; set; }
			public string	mbPostfixAsterix{ get; set; }
			public string	mbPrefixAsterix{ get; set; }
			public string	mbReadOnly{ get; set; }
			public string	mbTranslate{ get; set; }
			public string	mbImportant{ get; set; }
			public string	mbVersion{ get; set; }
			public string	mbId{ get; set; }
			public string	mbRawType{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbKey{ get; set; }
			public int 		lnKey{ get; set; }
			public string	mbMin{ get; set; }
			public string	mbMax{ get; set; }
			public string	mbLockId{ get; set; }
			public string	mbLKey{ get; set; }
			public string	mbRawFlags{ get; set; }
			public string	mbComment{ get; set; }
			public int 		lnComment{ get; set; }
			public string	mbDefaultValue{ get; set; }
			public int 		lnDefaultValue{ get; set; }
			public string	mbExternalData{ get; set; }
			public int 		lnExternalData{ get; set; }
			public string	mbInternalAcl{ get; set; }
			public int 		lnInternalAcl{ get; set; }
			public string	mbCommentTranslationKey{ get; set; }
			public int 		lnCommentTranslationKey{ get; set; }
			public string	mbNameTranslationKey{ get; set; }
			public int 		lnNameTranslationKey{ get; set; }
			public string	mbServerScriptName{ get; set; }
			public int 		lnServerScriptName{ get; set; }
			public string	mbTStamp{ get; set; }
			public int 		lnTStamp{ get; set; }
			public string	mbTStampSync{ get; set; }
			public int 		lnTStampSync{ get; set; }
			public string	mbValidateExpression{ get; set; }
			public int 		lnValidateExpression{ get; set; }
			public string	mbAllowedReferencedMaskIdsRaw{ get; set; }
			public int 		lnAllowedReferencedMaskIdsRaw{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// URL parameter names and an upload error marker as strings, a flag and two type ints, and
		/// three ln ints. It has no mb strings at all.
		/// </summary>
		public class DOCVERSION
		{
			public string	UPLOAD_RESULT_ERROR{ get; set; }
			public string	URL_PARAM_OFFSET{ get; set; }
			public string	URL_PARAM_LENGTH{ get; set; }
			public string	URL_PARAM_CREATE_DATE{ get; set; }
			public string	URL_PARAM_LAST_UPDATE{ get; set; }
			public string	URL_PARAM_LAST_ACCESS{ get; set; }
			public int 		FLAG_MILESTONE{ get; set; }
			public int 		TYPE_DOCVERSION{ get; set; }
			public int 		TYPE_ATTACHMENT{ get; set; }
			public int 	lnComment{ get; set; }
			public int 	lnVersion{ get; set; }
			public int 	lnExt{ get; set; }
		}
		
		/// <summary>
		/// Member-name strings, then sixteen selectors, every one typed BSetSordZ, so each can
		/// expose both bset and sordZ.
		/// </summary>
		public class EDITINFO
		{
			public string	mbMaskNames{ get; set; }
			public string	mbPathNames{ get; set; }
			public string	mbMarkerNames{ get; set; }
			public string	mbDocTemplates{ get; set; }
			public string	mbMask{ get; set; }
			public string	mbDocumentMembers{ get; set; }
			public string	mbAttachmentMembers{ get; set; }
			public string	mbSignatureMembers{ get; set; }
			public string	mbReplNames{ get; set; }
			public string	mbSordTypesJPG{ get; set; }
			public string	mbNoteMembers{ get; set; }
			public string	mbKeywordMembers{ get; set; }
			public string	mbPreviewMembers{ get; set; }
			public string	mbPhysPath{ get; set; }
			public string	mbAllMembers{ get; set; }
			public string	mbAllMembersLazy{ get; set; }
			public BSetSordZ mbSord{ get; set; }
			public BSetSordZ mbSordContentStream{ get; set; }
			public BSetSordZ mbSordLean{ get; set; }
			public BSetSordZ mbSordDoc{ get; set; }
			public BSetSordZ mbSordDocAtt{ get; set; }
			public BSetSordZ mbSordDocAttContentStream{ get; set; }
			public BSetSordZ mbSordDocSmallContent{ get; set; }
			public BSetSordZ mbSordPreviewSmallContent{ get; set; }
			public BSetSordZ mbDocument{ get; set; }
			public BSetSordZ mbAttachment{ get; set; }
			public BSetSordZ mbAll{ get; set; }
			public BSetSordZ mbBasicData{ get; set; }
			public BSetSordZ mbOnlyLock{ get; set; }
			public BSetSordZ mbNotes{ get; set; }
			public BSetSordZ mbSordNotes{ get; set; }
			public BSetSordZ mbOnlyId{ get; set; }
		}

		/// <summary>
		/// Three mb and ln pairs plus mbAllMembers.
		/// </summary>
		public class ELOIXOPT 
		{
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbIxId{ get; set; }
			public int 		lnIxId{ get; set; }
			public string	mbValue{ get; set; }
			public int 		lnValue{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Six strings and nothing else; a null means the key was not supplied.
		/// </summary>
		public class ESEARCHPARAMS
		{
			public string	TITLE{ get; set; }
			public string	FULLTEXT{ get; set; }
			public string	INDEX_FIELDS{ get; set; }
			public string	EXTRA_TEXT{ get; set; }
			public string	VERSION{ get; set; }
			public string	FEED{ get; set; }
		}

		/// <summary>
		/// Bus ids and event names are strings, but the WATCH_ operations are ints, so comparing a
		/// watch value with an event name needs a conversion.
		/// </summary>
		public class EVENTBUS
		{
			public string	BUSID_BROADCAST{ get; set; }
			public string	BUSID_USER{ get; set; }
			public string	BUSID_MAX_SYSTEM{ get; set; }
			public string	EVENT_TYPE_OPEN_CHAT{ get; set; }
			public string	EVENT_TYPE_CHAT{ get; set; }
			public string	EVENT_TYPE_CLOSE_CHAT{ get; set; }
			public string	EVENT_TYPE_WATCH_FOLDER{ get; set; }
			/// <summary>
			/// Three separate ints. If all are missing they read 0 and a single value matches all
			/// three.
			/// </summary>
			public int 		WATCH_INSERT{ get; set; }
			public int 		WATCH_UPDATE{ get; set; }
			public int 		WATCH_DELETE{ get; set; }
			public string	EVENT_OCR_REQUEST{ get; set; }
			public string	EVENT_OCR_RESULT{ get; set; }
			public string	EVENT_FULLTEXT_INDEXING_STATUS_UPDATE{ get; set; }
			public string	EVENT_TYPE_MAX_SYSTEM{ get; set; }	
		}
		
		/// <summary>
		/// Four option-name strings; a null means the key was not supplied.
		/// </summary>
		public class EXPORTOPTIONS 
		{
			public string	EXPORT_ALL_VERSIONS{ get; set; }
			public string	EXPORT_DOCUMENTS{ get; set; }
			public string	EXPORT_KEYWORDS{ get; set; }
			public string	EXPORT_REFERENCED_DOCUMENTS{ get; set; }
		}
		
		/// <summary>
		/// One BSetSordZ selector, then mb strings with ln partners and mbAllMembers.
		/// </summary>
		public class FEED
		{
			public BSetSordZ mbAll{ get; set; }
			public string	mbGuid{ get; set; }
			public int 		lnGuid{ get; set; }
			public string	mbCreateDateIso{ get; set; }
			public int 		lnCreateDateIso{ get; set; }
			public string	mbTStamp{ get; set; }
			public int 		lnTStamp{ get; set; }
			public string	mbObjGuid{ get; set; }
			public int 		lnObjGuid{ get; set; }
			public string	mbTStampSync{ get; set; }
			public int 		lnTStampSync{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Content-type strings, member strings, two BSet selectors and one ln int.
		/// </summary>
		public class FILEDATA
		{
			public string	mbContentType{ get; set; }
			public string	mbData{ get; set; }
			public string	mbStream{ get; set; }
			public BSet 	mbDataArray{ get; set; }
			public BSet 	mbDataStream{ get; set; }
			public string	CONTENT_TYPE_IMAGE_JPEG{ get; set; }
			public string	CONTENT_TYPE_IMAGE_PNG{ get; set; }
			public string	CONTENT_TYPE_IMAGE_X_ICON{ get; set; }
			public string	CONTENT_TYPE_IMAGE_X_ICO{ get; set; }
			public string	CONTENT_TYPE_IMAGE_BMP{ get; set; }
			/// <summary>
			/// Held as a string, not a number, so numeric use needs parsing: int.Parse throws on
			/// null or non-numeric text, while int.TryParse returns false.
			/// </summary>
			public string	MAX_BLOB_LENGTH{ get; set; }
			public int 		 lnContentType{ get; set; }
		}
		
		/// <summary>
		/// Has no members, so an instance holds no values whatever the payload sends under its key.
		/// </summary>
		public class FINDACTIONSINFO
		{
			
		}

		/// <summary>
		/// Field-name strings only. The _YEAR and _MONTH variants are separate keys, not derived
		/// from their base field here.
		/// </summary>
		public class FINDDIRECT
		{
			public string	FIELD_DESC{ get; set; }
			public string	FIELD_EXT{ get; set; }
			public string	FIELD_OWNER{ get; set; }
			public string	FIELD_TSTAMP{ get; set; }
			public string	FIELD_GUID{ get; set; }
			public string	FIELD_ID{ get; set; }
			public string	FIELD_DELDATE{ get; set; }
			public string	FIELD_DELDATE_YEAR{ get; set; }
			public string	FIELD_DELDATE_MONTH{ get; set; }
			public string	FIELD_IDATE{ get; set; }
			public string	FIELD_IDATE_YEAR{ get; set; }
			public string	FIELD_IDATE_MONTH{ get; set; }
			public string	FIELD_XDATE{ get; set; }
			public string	FIELD_XDATE_YEAR{ get; set; }
			public string	FIELD_XDATE_MONTH{ get; set; }
			public string	FIELD_MASK_ID{ get; set; }
			public string	FIELD_MASK_NAME{ get; set; }
			public string	FIELD_NAME{ get; set; }
			public string	FIELD_OWNER_ID{ get; set; }
			public string	FIELD_TYPE{ get; set; }
			public string	FIELD_OBJ_KEY{ get; set; }
			public string	FIELD_OBJ_KEY_TOKENIZED{ get; set; }
			public string	FIELD_OBJ_KEY_NUMERIC{ get; set; }
			public string	FIELD_OBJ_KEY_DATE{ get; set; }
			public string	FIELD_DOC_SIZE{ get; set; }
			public string	FIELD_VERSION_NUMBER{ get; set; }
			public string	FIELD_VERSION_COMMENT{ get; set; }
			public string	FIELD_VERSION_OWNER{ get; set; }
		}
		
		/// <summary>
		/// SOURCE_ ints and FLAG_ISEARCH_ ints kept side by side; the class stores them but never
		/// combines them.
		/// </summary>
		public class FULLTEXTCONFIG
		{
			public int 		SOURCE_CLASSIC{ get; set; }
			public int 		SOURCE_FTCAT{ get; set; }
			public int 		SOURCE_ISEARCH{ get; set; }
			public int 		SOURCE_ELASTICSEARCH{ get; set; }
			public int 		FLAG_ISEARCH_DID_YOU_MEAN{ get; set; }
			public int 		FLAG_ISEARCH_SEARCH_AS_YOU_TYPE{ get; set; }
			public int 		FLAG_ISEARCH_SUMMARY{ get; set; }
			public int 		FLAG_ISEARCH_COMPANY_THESAURUS{ get; set; }
			public int 		FLAG_ISEARCH_KNOWLEGE_MAP{ get; set; }
			public int 		FLAG_ISEARCH_ONTOLOGY_NET{ get; set; }
			public int 		FLAG_ISEARCH_ELO_THESAURUS{ get; set; }
			public int 		FLAG_ISEARCH_OPTIONSOFF{ get; set; }
			public int 		FLAG_ISEARCH_FEED{ get; set; }
		}
		
		/// <summary>
		/// Nine option-name strings; a null means the key was not supplied.
		/// </summary>
		public class IMPORTOPTIONS
		{
			public string	CREATE_SEPARATE_STRUCTURE{ get; set; }
			public string	GUIDS_KEEP{ get; set; }
			public string	GUIDS_KEEP_AND_SKIP{ get; set; }
			public string	GUIDS_NEW{ get; set; }
			public string	GUIDS_SCRIPT{ get; set; }
			public string	KEEP_FILING_DATE{ get; set; }
			public string	USE_EXPORTED_PATH{ get; set; }
			public string	IMPORT_KEYWORDS{ get; set; }
			public string	USE_PARENT_ACL{ get; set; }
		}
		
		/// <summary>
		/// Int selectors for cache areas plus one long, ALL.
		/// </summary>
		public class INVALIDATECACHE
		{
			public int 		MASKS{ get; set; }
			public int 		MARKERS{ get; set; }
			public int 		PATHS{ get; set; }
			public int 		SORD_TYPES{ get; set; }
			public int 		REPL_NAMES{ get; set; }
			public int 		CRYPT_INFO{ get; set; }
			public int 		USERS{ get; set; }
			public int 		KEYS{ get; set; }
			public int 		TRANSLATE_TERMS{ get; set; }
			public int 		NOTE_AND_COLD_IMAGES{ get; set; }
			public int 		WORKFLOWS{ get; set; }
			public int 		SUBSCRIPTIONS{ get; set; }
			public int 		HASHTAGCOUNT{ get; set; }
			public int 		OBJKEY_DISPLAY_DATA{ get; set; }
			public int 		DOCUMENT{ get; set; }
			public int 		ASPECTS{ get; set; }
			public int 		NO_FORWARD_TO_OTHER_IXS{ get; set; }
			public int 		SESSION{ get; set; }
			/// <summary>
			/// The only long in the tree. It can hold values above int.MaxValue (2,147,483,647),
			/// which none of the int members can, so casting it to int without a range check can
			/// silently change its value.
			/// </summary>
			public long 		ALL{ get; set; }
		}
		
		/// <summary>
		/// Error code ints. The codes are not compiled in, so a code can only be recognised by
		/// comparing against these after they are filled; before that every one reads 0. The error
		/// text itself arrives separately, in Response.exception.
		/// </summary>
		public class IXEXCEPTION
		{
			public int 		SERVER_ERROR{ get; set; }
			public int 		UNSUPPORTED_PROTOCOL_VERSION{ get; set; }
			public int 		INVALID_LICENSE{ get; set; }
			public int 		INVALID_PARAM{ get; set; }
			public int 		INVALID_SESSION{ get; set; }
			public int 		TEMP_PROBLEM_OLD{ get; set; }
			public int 		TEMP_PROBLEM{ get; set; }
			public int 		INVALID_CRYPT_KEY{ get; set; }
			public int 		SYNTAX_ERROR{ get; set; }
			public int 		PASSWORD_DENIED{ get; set; }
			public int 		ALREADY_EXISTS{ get; set; }
			public int 		LOCKED{ get; set; }
			public int 		NOT_FOUND{ get; set; }
			public int 		ACCESS_DENIED{ get; set; }
			public int 		NOT_EMPTY{ get; set; }
			public int 		SCRIPT_ERROR{ get; set; }
			public int 		NOT_IX{ get; set; }
			public int 		INTERNAL{ get; set; }
			public int 		UNSUPPORTED_FUNCTION{ get; set; }
			public int 		PROHIBITED_OPERATION{ get; set; }
		}
		
		/// <summary>
		/// Identifier and placeholder strings, two BSet selectors, then ints for limits and other
		/// values. MAX_CHILDREN and MAX_TREE_DEPTH read 0 when missing, so a depth check against
		/// them rejects everything past the root.
		/// </summary>
		public class KEYWORD
		{
			public string	KWID_STANDARD_LIST{ get; set; }
			public string	KWID_VERSION{ get; set; }
			public string	KWID_VERSION_COMMENT{ get; set; }
			public string	KWID_WORKFLOW{ get; set; }
			public string	KWID_USER_LIST{ get; set; }
			public string	PLACEHOLDER_DATE{ get; set; }
			public string	PLACEHOLDER_YEAR{ get; set; }
			public string	PLACEHOLDER_MONTH{ get; set; }
			public string	PLACEHOLDER_DAY{ get; set; }
			public string	PLACEHOLDER_USER_NAME{ get; set; }
			/// <summary>
			/// Begin and end markers arrive as two separate strings. Locating text between them
			/// needs both, and a null for either means the pair is not usable; string.IndexOf(null)
			/// throws ArgumentNullException.
			/// </summary>
			public string	PLACEHOLDER_COUNTER_BEGIN{ get; set; }
			public string	PLACEHOLDER_COUNTER_END{ get; set; }
			public string	mbRawText{ get; set; }
			public string	mbPreCookedText{ get; set; }
			public BSet 	mbEdit{ get; set; }
			public BSet 	mbView{ get; set; }
			public int 		MAX_CHILDREN{ get; set; }
			public int 		MAX_TREE_DEPTH{ get; set; }
			public int 		lnRootId{ get; set; }
			public int 		lnId{ get; set; }
			public int 		lnText{ get; set; }
		}
		
		/// <summary>
		/// PAIR uses its own single-string class while CROSS_LINK is a BSet, so the two selectors
		/// have different types despite the same shape.
		/// </summary>
		public class LINKSORD
		{
			public PAIR		PAIR{ get; set; }
			public BSet 	CROSS_LINK{ get; set; }
		}
		
		/// <summary>
		/// Six bset strings and six matching objects. FORCE, IF_FREE, NO, YES and DOC are BSet,
		/// while SORD is typed as the large SORD class.
		/// </summary>
		public class LOCK
		{
			public string	bsetNO{ get; set; }
			public string	bsetYES{ get; set; }
			public string	bsetFORCE{ get; set; }
			public string	bsetIF_FREE{ get; set; }
			public string	bsetSORD{ get; set; }
			public string	bsetDOC{ get; set; }
			public BSet 	NO{ get; set; }
			public BSet 	YES{ get; set; }
			public BSet 	FORCE{ get; set; }
			public BSet 	IF_FREE{ get; set; }
			/// <summary>
			/// Typed as SORD, so it carries SORD's bset plus every other SORD member; those other
			/// members read null or 0 unless the payload fills them under this key.
			/// </summary>
			public SORD 	SORD{ get; set; }
			public BSet 	DOC{ get; set; }
		}
		
		/// <summary>
		/// Has exactly the same members as MAPDOMAIN below but is a separate type, so a change to
		/// one class is not reflected in the other.
		/// </summary>
		public class MAPCONFIG
		{
			public string	DOMAIN_SORD{ get; set; }
			public string	DOMAIN_WORKFLOW_ACTIVE{ get; set; }
			public string	DOMAIN_WORKFLOW_FINISHED{ get; set; }
			public string	DOMAIN_IX_OPTIONS{ get; set; }
			public string	DOMAIN_DM_OPTIONS{ get; set; }
			public string	DOMAIN_FT_OPTIONS{ get; set; }
			public string	DOMAIN_ELOXC{ get; set; }
			public string	DOMAIN_AL_OPTIONS{ get; set; }
			public string	mbFlags{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Four ints and no strings; each reads 0 when missing.
		/// </summary>
		public class MAPDATA
		{
			public int 		lnValue{ get; set; }
			public int 		lnKey{ get; set; }
			public int 		lnId{ get; set; }
			public int 		lnBlob{ get; set; }
		}

		/// <summary>
		/// Member-for-member copy of MAPCONFIG. Root exposes both, each filled from its own key,
		/// and nothing here keeps them in step.
		/// </summary>
		public class MAPDOMAIN
		{
			public string	DOMAIN_SORD{ get; set; }
			public string	DOMAIN_WORKFLOW_ACTIVE{ get; set; }
			public string	DOMAIN_WORKFLOW_FINISHED{ get; set; }
			public string	DOMAIN_IX_OPTIONS{ get; set; }
			public string	DOMAIN_DM_OPTIONS{ get; set; }
			public string	DOMAIN_FT_OPTIONS{ get; set; }
			public string	DOMAIN_ELOXC{ get; set; }
			public string	DOMAIN_AL_OPTIONS{ get; set; }
			public string	mbFlags{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Member strings, two selectors (mbAll as BSetSordZ, mbAllNoItems as a plain BSet), then
		/// mb strings with ln partners. mbUserId and mbHistSource have none.
		/// </summary>
		public class MAPHIST
		{
			public string	mbHistItems{ get; set; }
			public string	mbAllMembers{ get; set; }
			public string	mbAllMembersNoItems{ get; set; }
			public BSetSordZ mbAll{ get; set; }
			public BSet 	mbAllNoItems{ get; set; }
			public string	mbHistGuid{ get; set; }
			public int 		lnHistGuid{ get; set; }
			public string	mbTimeStampUTC{ get; set; }
			public int 		lnTimeStampUTC{ get; set; }
			public string	mbMapGuid{ get; set; }
			public int 		lnMapGuid{ get; set; }
			public string	mbUserId{ get; set; }
			public string	mbUserName{ get; set; }
			public int 		lnUserName{ get; set; }
			public string	mbHistSource{ get; set; }
			public string	mbTimeStampLocal{ get; set; }
			public int 		lnTimeStampLocal{ get; set; }
			public string	mbWorkStation{ get; set; }
			public int 		lnWorkStation{ get; set; }
		}
		
		/// <summary>
		/// Base selector holding one bset string. BSetSordZ is the only class that derives from it;
		/// NOTHING, OR, VERBOSE and the other single-string classes repeat the shape without
		/// inheriting it.
		/// </summary>
		public class BSet
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// Adds sordZ, itself a BSet, so any BSetSordZ can be used as a BSet. Reading sordZ.bset
		/// takes two null checks: one on sordZ and one on its string.
		/// </summary>
		public class BSetSordZ : BSet
		{
			public BSet 	sordZ{ get; set; }
		}
		
		/// <summary>
		/// Four limit ints. Missing ones read 0, so a test such as depth &gt;= MIN_NAV_DEPTH passes
		/// for every depth.
		/// </summary>
		public class NAVINFO
		{
			public int 		MIN_NAV_DEPTH{ get; set; }
			public int 		MIN_NAV_MAX_COUNT{ get; set; }
			public int 		MIN_NAV_SIBLINGS{ get; set; }
			public int 		SKIP_NAV_LIMIT{ get; set; }
		}
		
		/// <summary>
		/// Member strings, three selectors (mbAll and mbOnlyLock as BSetSordZ, mbNoDesc as BSet),
		/// type ints and one color int, then mb strings with ln partners.
		/// </summary>
		public class NOTE
		{
			public string	mbObjId{ get; set; }
			public string	mbLockId{ get; set; }
			public string	mbNoteText{ get; set; }
			public string	mbNoteImage{ get; set; }
			public string	mbNoteFreehand{ get; set; }
			public BSetSordZ mbAll{ get; set; }
			public BSet 	mbNoDesc{ get; set; }
			public BSetSordZ mbOnlyLock{ get; set; }
			public string	mbDeleted{ get; set; }
			public string	mbAclItems{ get; set; }
			public string	mbCreateDateIso{ get; set; }
			/// <summary>
			/// Two series of type ints share this class: the annotation types through
			/// TYPE_ANNOTATION_STAMP_NEW, then TYPE_NONE through TYPE_NORMAL_ACL. Only the names
			/// tell them apart, and both series read 0 when missing.
			/// </summary>
			public int 		TYPE_ANNOTATION_MARKER{ get; set; }
			public int 		TYPE_ANOTEW_MARKER{ get; set; }
			public int 		TYPE_ANNOTATION_NOTE{ get; set; }
			public int 		TYPE_ANOTEWG_NOTE{ get; set; }
			public int 		TYPE_ANNOTATION_FREEHAND{ get; set; }
			public int 		TYPE_ANNOTATION_RECTANGLE{ get; set; }
			public int 		TYPE_ANNOTATION_FILLEDRECTANGLE{ get; set; }
			public int 		TYPE_ANNOTATION_HOLLOWRECTANGLE{ get; set; }
			public int 		TYPE_ANNOTATION_LINE{ get; set; }
			public int 		TYPE_ANNOTATION_TEXT{ get; set; }
			public int 		TYPE_ANNOTATION_FILETEXT{ get; set; }
			public int 		TYPE_ANNOTATION_STAMP{ get; set; }
			public int 		TYPE_ANNOTATION_NOTE_WITHFONT{ get; set; }
			public int 		TYPE_ANNOTATION_HORIZONTAL_LINE{ get; set; }
			public int 		TYPE_ANNOTATION_STRIKEOUT{ get; set; }
			public int 		TYPE_ANNOTATION_STAMP_NEW{ get; set; }
			public int 		TYPE_NONE{ get; set; }
			public int 		TYPE_NORMAL{ get; set; }
			public int 		TYPE_PERSONAL{ get; set; }
			public int 		TYPE_STAMP{ get; set; }
			public int 		TYPE_NORMAL_ACL{ get; set; }
			public int 		COLOR_ANNOTATION_MARKER_DM{ get; set; }
			public string	mbId{ get; set; }
			public string	mbParentId{ get; set; }
			public string	mbPageNo{ get; set; }
			public string	mbXPos{ get; set; }
			public string	mbYPos{ get; set; }
			public string	mbOwnerId{ get; set; }
			public string	mbType{ get; set; }
			public string	mbHLock{ get; set; }
			public string	mbCreateDate{ get; set; }
			public string	mbDesc{ get; set; }
			public int 		lnDesc{ get; set; }
			public string	mbGuid{ get; set; }
			public int 		lnGuid{ get; set; }
			public string	mbTStamp{ get; set; }
			public int 		lnTStamp{ get; set; }
			public string	mbStatus{ get; set; }
			public string	mbWidth{ get; set; }
			public string	mbHeight{ get; set; }
			public string	mbAcl{ get; set; }
			public int 		lnAcl{ get; set; }
			public string	mbColor{ get; set; }
			public string	mbDeleteDate{ get; set; }
			public string	mbTStampSync{ get; set; }
			public int 		lnTStampSync{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// A single limit. Missing, it reads 0, so a loop bounded by it stops before its first
		/// pass.
		/// </summary>
		public class NOTEFREEHAND
		{
			public int 		MAX_POINTS{ get; set; }
		}
		
		/// <summary>
		/// Placeholder and separator strings beside member strings and two selectors. The RAW_
		/// separators are strings, not chars, so splitting with them needs a string-separator
		/// overload of Split.
		/// </summary>
		public class NOTETEMPLATE
		{
			public string	mbId{ get; set; }
			public string	mbName{ get; set; }
			public string	mbUserId{ get; set; }
			public string	mbNoteText{ get; set; }
			public string	mbNoteImage{ get; set; }
			public string	mbAcl{ get; set; }
			public string	mbAllMembers{ get; set; }
			public BSet 	mbMin{ get; set; }
			public BSetSordZ mbAll{ get; set; }
			public string	PLACEHOLDER_USERNAME{ get; set; }
			public string	PLACEHOLDER_DATE{ get; set; }
			public string	PLACEHOLDER_TIME{ get; set; }
			public string	USERID_ALL{ get; set; }
			public string	RAW_ITEM_SEPARATOR{ get; set; }
			public string	RAW_SUBITEM_SEPARATOR{ get; set; }
			public string	RAW_STAMPINFO_SEPARATOR{ get; set; }
			public int 		lnName{ get; set; }
			public int 		lnText{ get; set; }
		}
		
		/// <summary>
		/// Single-string selector used by CHECKINUSERS and CHECKOUTUSERS; not derived from BSet.
		/// </summary>
		public class NOTHING
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// DUMMY_KEY_ID as an int, then mb strings with ln partners. mbObjId and mbId have none.
		/// </summary>
		public class OBJKEY
		{
			public int 		DUMMY_KEY_ID{ get; set; }
			public string	mbObjId{ get; set; }
			public string	mbId{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbData{ get; set; }
			public int 		lnData{ get; set; }
			public string	mbUdata{ get; set; }
			public int 		lnUdata{ get; set; }
			public string	mbSdata{ get; set; }
			public int 		lnSdata{ get; set; }
			public string	mbOdouble{ get; set; }
			public int 		lnOdouble{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Several option groups as ints: output formats, message languages, units, spacing modes,
		/// page selection, encodings, PDF quality, PDF compliance and whitespace handling. They
		/// share one class, so a value from one group can equal a constant from another by chance,
		/// and every member reads 0 when missing.
		/// </summary>
		public class OCRINFO
		{
			public int 		PDF{ get; set; }
			public int 		TEXT{ get; set; }
			public int 		XML{ get; set; }
			public int 		CHAR_AND_RECT{ get; set; }
			public int 		CHAR_AND_RECT_EX{ get; set; }
			public int 		CHAR_AND_RECT_XML{ get; set; }
			public int 		MESSAGES_LANGUAGE_ENGLISH{ get; set; }
			public int 		MESSAGES_LANGUAGE_RUSSIAN{ get; set; }
			public int 		MESSAGES_LANGUAGE_GERMAN{ get; set; }
			public int 		MESSAGES_LANGUAGE_FRENCH{ get; set; }
			public int 		MESSAGES_LANGUAGE_UKRAINIAN{ get; set; }
			public int 		MESSAGES_LANGUAGE_SPANISH{ get; set; }
			public int 		MESSAGES_LANGUAGE_ITALIAN{ get; set; }
			public int 		MESSAGES_LANGUAGE_DUTCHSTANDARD{ get; set; }
			public int 		MESSAGES_LANGUAGE_PORTUGUESE{ get; set; }
			public int 		MESSAGES_LANGUAGE_SLOVAK{ get; set; }
			public int 		MESSAGES_LANGUAGE_POLISH{ get; set; }
			public int 		MESSAGES_LANGUAGE_CZECH{ get; set; }
			public int 		MESSAGES_LANGUAGE_HUNGARIAN{ get; set; }
			public int 		MESSAGES_LANGUAGE_LITHUANIAN{ get; set; }
			public int 		MESSAGES_LANGUAGE_LATVIAN{ get; set; }
			public int 		MESSAGES_LANGUAGE_ESTONIAN{ get; set; }
			public int 		MESSAGES_LANGUAGE_BULGARIAN{ get; set; }
			public int 		UNIT_POINT{ get; set; }
			public int 		UNIT_MILLIMETER{ get; set; }
			public int 		UNIT_INCH{ get; set; }
			public int 		UNIT_PER_THOUSAND{ get; set; }
			public int 		SPACES_NORMAL{ get; set; }
			public int 		SPACES_TWOSPACES{ get; set; }
			public int 		SPACES_EXACT{ get; set; }
			public int 		ALL_PAGES{ get; set; }
			public int 		EVEN_PAGES{ get; set; }
			public int 		ODD_PAGES{ get; set; }
			public int 		ENCODING_UTF8{ get; set; }
			public int 		ENCODING_UTF16{ get; set; }
			public int 		ENCODING_UTF16LE{ get; set; }
			public int 		PDF_QUALITY_MAXQUALITY{ get; set; }
			public int 		PDF_QUALITY_BALANCED{ get; set; }
			public int 		PDF_QUALITY_MINSIZE{ get; set; }
			public int 		PDF_QUALITY_MAXSPEED{ get; set; }
			public int 		PDF_COMPLIANCE_PDFA_3U{ get; set; }
			public int 		PDF_COMPLIANCE_PDFA_3A{ get; set; }
			public int 		PDF_COMPLIANCE_PDFA_2U{ get; set; }
			public int 		PDF_COMPLIANCE_PDFA_2A{ get; set; }
			public int 		PDF_COMPLIANCE_PDFA_1B{ get; set; }
			public int 		PDF_COMPLIANCE_PDFA_1A{ get; set; }
			public int 		PDF_COMPLIANCE_NONE{ get; set; }
			public int 		WHITESPACE_DEFAULT{ get; set; }
			public int 		WHITESPACE_REPLACE{ get; set; }
		}

		/// <summary>
		/// Single-string selector used by SEARCHMODE.ONE_TERM.
		/// </summary>
		public class ONETERM
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// Single-string selector used by SEARCHMODE.OR.
		/// </summary>
		public class OR
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// Two limits and three ln ints, then member strings. MAX_OU_PROP and MAX_ORG_UNITS read 0
		/// when missing, so a count check against them rejects any nonzero count.
		/// </summary>
		public class ORGUNITINFO
		{
			public int 		MAX_OU_PROP{ get; set; }
			public int 		MAX_ORG_UNITS{ get; set; }
			public int 		lnName{ get; set; }
			public int 		lnDesc{ get; set; }
			public int 		lnOuProp{ get; set; }
			public string	mbId{ get; set; }
			public string	mbName{ get; set; }
			public string	mbDesc{ get; set; }
			public string	mbOuProps{ get; set; }
			public string	mbTStamp{ get; set; }
			public string	mbGuid{ get; set; }
		}
		
		/// <summary>
		/// Single-string selector used by LINKSORD.PAIR.
		/// </summary>
		public class PAIR
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// Single-string selector used by CHECKINUSERS.PASSWORD.
		/// </summary>
		public class PASSWORD
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// A DPI int and SIZE_ ints. Their declaration order (ORIGINAL, TINY, MEDIUM, TINIER,
		/// LARGE) says nothing about their values, so compare values only as supplied.
		/// </summary>
		public class PREVIEWIMAGEINFO
		{
			public int 		DEFAULT_DPI{ get; set; }
			public int 		SIZE_ORIGINAL{ get; set; }
			public int 		SIZE_TINY{ get; set; }
			public int 		SIZE_MEDIUM{ get; set; }
			public int 		SIZE_TINIER{ get; set; }
			public int 		SIZE_LARGE{ get; set; }
		}
		
		/// <summary>
		/// Single-string selector used by USERTASKSORTORDER.PRIORITY_DATE_NAME.
		/// </summary>
		public class PRIORITYDATENAME
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// Single-string selector used by USERTASKSORTORDER.PRIORITY_DATE_NAME_INV.
		/// </summary>
		public class PRIORITYDATENAMEINV
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// DELSTATUS_ and ERRORMODE_ ints and the PROCMSGMAX limit; missing ones read 0.
		/// </summary>
		public class PROCESSINFO
		{
			public int 		DELSTATUS_ALL{ get; set; }
			public int 		DELSTATUS_DELETED{ get; set; }
			public int 		DELSTATUS_VALID{ get; set; }
			public int 		ERRORMODE_ALL{ get; set; }
			public int 		ERRORMODE_CRITICAL_ONLY{ get; set; }
			public int 		ERRORMODE_SKIP_PROCINFO{ get; set; }
			public int 		ERRORMODE_SKIP_SUBTREE{ get; set; }
			public int 		PROCMSGMAX{ get; set; }
		}
		
		/// <summary>
		/// Member strings with ln partners. mbRemaining, mbDocId, mbUserId and mbObjId have none.
		/// </summary>
		public class PUBLICDOWNLOAD
		{
			public string	mbId{ get; set; }
			public int 		lnId{ get; set; }
			public string	mbTimeStamp{ get; set; }
			public int 		lnTimeStamp{ get; set; }
			public string	mbRemaining{ get; set; }
			public string	mbExpiration{ get; set; }
			public int 		lnExpiration{ get; set; }
			public string	mbDocId{ get; set; }
			public string	mbUserId{ get; set; }
			public string	mbObjId{ get; set; }
			public string	mbFileName{ get; set; }
			public int 		lnFileName{ get; set; }
			public string	mbAttachmentCode{ get; set; }
			public int 		lnAttachmentCode{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// All members are strings except two ln ints. Here mbAll is a plain string, not a selector
		/// object as in most classes, so it has no bset or sordZ.
		/// </summary>
		public class REMINDER
		{
			public string	mbObjGuid{ get; set; }
			public string	mbAll{ get; set; }
			public string	mbCreateDateIso{ get; set; }
			public string	mbDeleted{ get; set; }
			public string	mbPromptDateIso{ get; set; }
			public string	mbDueDateIso{ get; set; }
			public string	mbLockName{ get; set; }
			public string	mbNotifyOnDelete{ get; set; }
			public string	mbNotifyOnView{ get; set; }
			public string	mbReceiverName{ get; set; }
			public string	mbSenderName{ get; set; }
			public string	mbId{ get; set; }
			public string	mbObjId{ get; set; }
			public string	mbReceiverId{ get; set; }
			public string	mbSenderId{ get; set; }
			public string	mbPromptDate{ get; set; }
			public string	mbCreateDate{ get; set; }
			public string	mbDueDate{ get; set; }
			public string	mbPrio{ get; set; }
			public string	mbActionCode{ get; set; }
			public string	mbLockId{ get; set; }
			public string	mbObjType{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbDesc{ get; set; }
			public int 		lnDesc{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Member strings with ln partners. mbId, mbImage, mbMobile and mbPriority have none.
		/// </summary>
		public class REPLSETNAME
		{
			public string	mbId{ get; set; }
			public string	mbImage{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbDesc{ get; set; }
			public int 		lnDesc{ get; set; }
			public string	mbTStamp{ get; set; }
			public int 		lnTStamp{ get; set; }
			public string	mbMobile{ get; set; }
			public string	mbTStampSync{ get; set; }
			public int 		lnTStampSync{ get; set; }
			public string	mbPriority{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// These same members appear again at the end of REPORTINFO, but the two classes are
		/// unrelated types.
		/// </summary>
		public class REPORT
		{
			public string	mbId{ get; set; }
			public int 		lnId{ get; set; }
			public string	mbActionNo{ get; set; }
			public string	mbUserId{ get; set; }
			public string	mbActTime{ get; set; }
			public string	mbObjId{ get; set; }
			public string	mbExtra1{ get; set; }
			public string	mbExtra2{ get; set; }
			public string	mbSessionNo{ get; set; }
			public string	mbText{ get; set; }
			public int 		lnText{ get; set; }
			public string	mbExtra3{ get; set; }
			public int 		lnExtra3{ get; set; }
			public string	mbAllMembers{ get; set; }
		}

		/// <summary>
		/// Action ints in the ACT_CLIENT_, ACT_DM_, ACT_IX_ and ACT_CUSTOM_ groups, EXTRA2_ ints,
		/// then the report member strings that REPORT also has.
		/// </summary>
		public class REPORTINFO
		{
			public int 		ACT_CLIENT_NONE{ get; set; }
			public int 		ACT_CLIENT_ELOSTART{ get; set; }
			public int 		ACT_CLIENT_ELOEND{ get; set; }
			public int 		ACT_CLIENT_COMPLAIN{ get; set; }
			public int 		ACT_CLIENT_DELETEDOCS{ get; set; }
			public int 		ACT_ISWRITESESSION{ get; set; }
			public int 		ACT_CLIENT_KEYCHANGED{ get; set; }
			public int 		ACT_CLIENT_USERCHANGED{ get; set; }
			public int 		ACT_CLIENT_COLORCHANGED{ get; set; }
			public int 		ACT_CLIENT_PATHCHANGED{ get; set; }
			public int 		ACT_CLIENT_MASKCHANGED{ get; set; }
			public int 		ACT_CLIENT_REPORTCHANGED{ get; set; }
			public int 		ACT_CLIENT_PWDCHANGED{ get; set; }
			public int 		ACT_CLIENT_SEARCH{ get; set; }
			public int 		ACT_CLIENT_CREATEDOC{ get; set; }
			public int 		ACT_CLIENT_CHANGEDOC{ get; set; }
			public int 		ACT_CLIENT_EDITDOC{ get; set; }
			public int 		ACT_CLIENT_VIEWDOC{ get; set; }
			public int 		ACT_CLIENT_ERASEDOC{ get; set; }
			public int 		ACT_CLIENT_MOVEDOC{ get; set; }
			public int 		ACT_CLIENT_REFDOC{ get; set; }
			public int 		ACT_CLIENT_CHANGEKEY{ get; set; }
			public int 		ACT_CLIENT_CHANGEKIND{ get; set; }
			public int 		ACT_CLIENT_CHANGEATTACH{ get; set; }
			public int 		ACT_CLIENT_CONVERT_FORMAT{ get; set; }
			public int 		ACT_CLIENT_CHECKOUT{ get; set; }
			public int 		ACT_CLIENT_CHECKIN{ get; set; }
			public int 		ACT_CLIENT_SHOWDOC{ get; set; }
			public int 		ACT_CLIENT_DELVERSION{ get; set; }
			public int 		ACT_CLIENT_CREATESOR{ get; set; }
			public int 		ACT_CLIENT_CHANGESOR{ get; set; }
			public int 		ACT_CLIENT_EDITSOR{ get; set; }
			public int 		ACT_CLIENT_VIEWSOR{ get; set; }
			public int 		ACT_CLIENT_ERASESOR{ get; set; }
			public int 		ACT_CLIENT_MOVESOR{ get; set; }
			public int 		ACT_CLIENT_REFSOR{ get; set; }
			public int 		ACT_CLIENT_SHOWSOR{ get; set; }
			public int 		ACT_CLIENT_ADDREF{ get; set; }
			public int 		ACT_CLIENT_ERASEREF{ get; set; }
			public int 		ACT_CLIENT_MOVEREF{ get; set; }
			/// <summary>
			/// WVFIRST and WVLAST, like POSTFIRST and POSTLAST below, are stored bounds. A test
			/// such as ACT_CLIENT_WVFIRST &lt;= n &amp;&amp; n &lt;= ACT_CLIENT_WVLAST needs both
			/// supplied; with both missing only n == 0 passes.
			/// </summary>
			public int 		ACT_CLIENT_WVFIRST{ get; set; }
			public int 		ACT_CLIENT_WVNEW{ get; set; }
			public int 		ACT_CLIENT_WVCHANGE{ get; set; }
			public int 		ACT_CLIENT_WVDELETE{ get; set; }
			public int 		ACT_CLIENT_WVSEND{ get; set; }
			public int 		ACT_CLIENT_WVRECEIVE{ get; set; }
			public int 		ACT_CLIENT_WVNEWSEND{ get; set; }
			public int 		ACT_CLIENT_WVCHANGESEND{ get; set; }
			public int 		ACT_CLIENT_WVLAST{ get; set; }
			public int 		ACT_CLIENT_POSTFIRST{ get; set; }
			public int 		ACT_CLIENT_POSTDELETE{ get; set; }
			public int 		ACT_CLIENT_POSTDOCBUILD{ get; set; }
			public int 		ACT_CLIENT_POSTEDIT{ get; set; }
			public int 		ACT_CLIENT_POSTSCHLAGWORT{ get; set; }
			public int 		ACT_CLIENT_POSTCOPYTO{ get; set; }
			public int 		ACT_CLIENT_POSTMOVETO{ get; set; }
			public int 		ACT_CLIENT_POSTMOVE{ get; set; }
			public int 		ACT_CLIENT_POSTCOLLECT{ get; set; }
			public int 		ACT_CLIENT_POSTNEWOLE{ get; set; }
			public int 		ACT_CLIENT_POSTEXPAND{ get; set; }
			public int 		ACT_CLIENT_POSTIMPORT{ get; set; }
			public int 		ACT_CLIENT_POSTRECEIVE{ get; set; }
			public int 		ACT_CLIENT_POSTLAST{ get; set; }
			public int 		ACT_CLIENT_CREATEFLOWTEMPL{ get; set; }
			public int 		ACT_CLIENT_EDITFLOWTEMPL{ get; set; }
			public int 		ACT_CLIENT_DELFLOWTEMPL{ get; set; }
			public int 		ACT_CLIENT_STARTFLOW{ get; set; }
			public int 		ACT_CLIENT_RECEIVEFLOW{ get; set; }
			public int 		ACT_CLIENT_FORWARDFLOW{ get; set; }
			public int 		ACT_CLIENT_EDITFLOWACTIVE{ get; set; }
			public int 		ACT_CLIENT_DELFLOWACTIVE{ get; set; }
			public int 		ACT_CLIENT_FLOWTIMELIMIT{ get; set; }
			public int 		ACT_CLIENT_FLOWERRORYESNO{ get; set; }
			public int 		ACT_CLIENT_MASKTEXTTOOLONG{ get; set; }
			public int 		ACT_CLIENT_NEWVERT{ get; set; }
			public int 		ACT_CLIENT_DELVERT{ get; set; }
			public int 		ACT_CLIENT_FREEVERT{ get; set; }
			public int 		ACT_CLIENT_REMOVEVERT{ get; set; }
			public int 		ACT_CLIENT_SETVERT{ get; set; }
			public int 		ACT_CLIENT_RESETVERT{ get; set; }
			public int 		ACT_CLIENT_PICKPOST{ get; set; }
			public int 		ACT_CLIENT_DELETENOTE{ get; set; }
			public int 		ACT_CLIENT_CREATENOTE{ get; set; }
			public int 		ACT_CLIENT_EDITNOTE{ get; set; }
			public int 		ACT_DM_READDOC{ get; set; }
			/// <summary>
			/// ACT_IX_FIRST and ACT_IX_LAST are separate ints, not derived from the ACT_IX_ codes
			/// that follow, so nothing here checks that every ACT_IX_ code falls between them.
			/// </summary>
			public int 		ACT_IX_FIRST{ get; set; }
			public int 		ACT_IX_LAST{ get; set; }
			public int 		ACT_IX_LOGIN{ get; set; }
			public int 		ACT_IX_LOGOUT{ get; set; }
			public int 		ACT_IX_MINI_APP_LOGIN{ get; set; }
			public int 		ACT_IX_LOCK_ARCHIVE{ get; set; }
			public int 		ACT_IX_CREATE_USER{ get; set; }
			public int 		ACT_IX_CHECKIN_USER{ get; set; }
			public int 		ACT_IX_DELETE_USER{ get; set; }
			public int 		ACT_IX_CREATE_KEY{ get; set; }
			public int 		ACT_IX_CHECKIN_KEY{ get; set; }
			public int 		ACT_IX_DELETE_KEY{ get; set; }
			public int 		ACT_IX_CREATE_SORD{ get; set; }
			public int 		ACT_IX_CHECKOUT_SORD{ get; set; }
			public int 		ACT_IX_CHECKIN_SORD{ get; set; }
			public int 		ACT_IX_DELETE_SORD{ get; set; }
			public int 		ACT_IX_DELETE_REFERENCE{ get; set; }
			public int 		ACT_IX_CHANGE_ACL{ get; set; }
			public int 		ACT_IX_CHANGE_RS{ get; set; }
			public int 		ACT_IX_CREATE_DOCUMENT{ get; set; }
			public int 		ACT_IX_CHANGE_DELDATE{ get; set; }
			public int 		ACT_IX_COPY_SORD{ get; set; }
			public int 		ACT_IX_REFERENCE_SORD{ get; set; }
			public int 		ACT_IX_MOVE_SORD{ get; set; }
			public int 		ACT_IX_LINK_SORD{ get; set; }
			public int 		ACT_IX_UNLINK_SORD{ get; set; }
			public int 		ACT_IX_CHECKOUT_DOCVERSION{ get; set; }
			public int 		ACT_IX_CHECKIN_DOCVERSION{ get; set; }
			public int 		ACT_IX_CREATE_DOC_MASK{ get; set; }
			public int 		ACT_IX_CHECKIN_DOC_MASK{ get; set; }
			public int 		ACT_IX_DELETE_DOC_MASK{ get; set; }
			public int 		ACT_IX_CHECKIN_REPL_NAME{ get; set; }
			public int 		ACT_IX_CHECKIN_REPORT_OPTIONS{ get; set; }
			public int 		ACT_IX_DELETE_REPORT{ get; set; }
			public int 		ACT_IX_CHECKIN_COLOR{ get; set; }
			public int 		ACT_IX_CHECKIN_USER_PROFILE{ get; set; }
			public int 		ACT_IX_DELETE_USER_PROFILE{ get; set; }
			public int 		ACT_IX_CREATE_WORKFLOW{ get; set; }
			public int 		ACT_IX_CHECKIN_WORKFLOW{ get; set; }
			public int 		ACT_IX_DELETE_WORKFLOW{ get; set; }
			public int 		ACT_IX_EDIT_WORKFLOW_NODE{ get; set; }
			public int 		ACT_IX_START_WORKFLOW{ get; set; }
			public int 		ACT_IX_START_ADHOC_WORKFLOW{ get; set; }
			public int 		ACT_IX_TERMINATE_WORKFLOW{ get; set; }
			public int 		ACT_IX_TAKE_WORKFLOW_NODE{ get; set; }
			public int 		ACT_IX_DELEGATE_WORKFLOW{ get; set; }
			public int 		ACT_IX_CHECKIN_CONFIG_FILE{ get; set; }
			public int 		ACT_IX_DELETE_CONFIG_FILE{ get; set; }
			public int 		ACT_IX_CHECKIN_COUNTER{ get; set; }
			public int 		ACT_IX_DELETE_COUNTER{ get; set; }
			public int 		ACT_IX_INCREMENT_COUNTER{ get; set; }
			public int 		ACT_IX_CHECKIN_SORD_TYPE{ get; set; }
			public int 		ACT_IX_DELETE_SORD_TYPE{ get; set; }
			public int 		ACT_IX_CREATE_NOTE{ get; set; }
			public int 		ACT_IX_CHECKIN_NOTE{ get; set; }
			public int 		ACT_IX_CHECKOUT_NOTE{ get; set; }
			public int 		ACT_IX_DELETE_NOTE{ get; set; }
			public int 		ACT_IX_NEWVERT{ get; set; }
			public int 		ACT_IX_DELVERT{ get; set; }
			public int 		ACT_IX_FREEVERT{ get; set; }
			public int 		ACT_IX_REMOVEVERT{ get; set; }
			public int 		ACT_IX_SETVERT{ get; set; }
			public int 		ACT_IX_RESETVERT{ get; set; }
			public int 		ACT_IX_SUBSTITUTION_NEW{ get; set; }
			public int 		ACT_IX_SUBSTITUTION_DELETE{ get; set; }
			public int 		ACT_IX_SUBSTITUTION_DEACTIVATE{ get; set; }
			public int 		ACT_IX_SUBSTITUTION_ACTIVATE{ get; set; }
			public int 		ACT_IX_SUBSTITUTION_CHANGE{ get; set; }
			public int 		ACT_IX_SUBSTITUTION_FORWARD{ get; set; }
			public int 		ACT_IX_SUBSTITUTION_TRANSFER{ get; set; }
			public int 		ACT_IX_CREATE_ASPECT{ get; set; }
			public int 		ACT_IX_CHECKIN_ASPECT{ get; set; }
			public int 		ACT_IX_DELETE_ASPECT{ get; set; }
			/// <summary>
			/// ACT_CUSTOM_FIRST and ACT_CUSTOM_LAST bound a range the same way. If FIRST is 1000
			/// and LAST is missing, the range 1000 to 0 is empty and no code passes.
			/// </summary>
			public int 		ACT_CUSTOM_FIRST{ get; set; }
			public int 		ACT_CUSTOM_LAST{ get; set; }
			/// <summary>
			/// EXTRA2_ ints share this class with the action codes; only the prefix separates the
			/// two series.
			/// </summary>
			public int 		EXTRA2_LOCK{ get; set; }
			public int 		EXTRA2_FORCE{ get; set; }
			public int 		EXTRA2_DOCVERSION{ get; set; }
			public int 		EXTRA2_ATTACHMENT{ get; set; }
			public int 		EXTRA2_SIGNATURE{ get; set; }
			public int 		EXTRA2_PREVIEW{ get; set; }
			public int 		EXTRA2_FINALLY{ get; set; }
			public int 		EXTRA2_WF_ACTIVE{ get; set; }
			public int 		EXTRA2_WF_TEMPLATE{ get; set; }
			public int 		EXTRA2_WF_FINISHED{ get; set; }
			public int 		EXTRA2_WF_TERMINATE{ get; set; }
			public int 		EXTRA2_WF_CANCEL{ get; set; }
			public int 		EXTRA2_NOTE_NORMAL{ get; set; }
			public int 		EXTRA2_NOTE_PERSONAL{ get; set; }
			public int 		EXTRA2_NOTE_STAMP{ get; set; }
			public int 		EXTRA2_SSO_LOGIN{ get; set; }
			public int 		EXTRA2_ANNOTATION_MARKER{ get; set; }
			public int 		EXTRA2_ANNOTATION_NOTE{ get; set; }
			public int 		EXTRA2_REPORT_AS_LOGIN{ get; set; }
			public int 		EXTRA2_ALL_NOTES_OF_SORD{ get; set; }
			public int 		EXTRA2_INDEXSEARCH{ get; set; }
			public string	mbAction{ get; set; }
			public string	mbComment{ get; set; }
			public string	mbActTimeISO{ get; set; }
			public string	mbUserName{ get; set; }
			public string	mbId{ get; set; }
			public int 		lnId{ get; set; }
			public string	mbActionNo{ get; set; }
			public string	mbUserId{ get; set; }
			public string	mbActTime{ get; set; }
			public string	mbObjId{ get; set; }
			public string	mbExtra1{ get; set; }
			public string	mbExtra2{ get; set; }
			public string	mbSessionNo{ get; set; }
			public string	mbText{ get; set; }
			public int 		lnText{ get; set; }
			public string	mbExtra3{ get; set; }
			public int 		lnExtra3{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Four bset strings and four objects. VERBOSE uses its own class, while NO, LIMITED and
		/// FULL are BSet.
		/// </summary>
		public class REPORTMODE
		{
			public string	bsetNO{ get; set; }
			public string	bsetLIMITED{ get; set; }
			public string	bsetVERBOSE{ get; set; }
			public string	bsetFULL{ get; set; }
			public BSet 	NO{ get; set; }
			public BSet 	LIMITED{ get; set; }
			public VERBOSE 	VERBOSE{ get; set; }
			public BSet 	FULL{ get; set; }
		}
		/// <summary>
		/// ERP_ ints from ERP_LOGFIRSTMESSAGE to ERP_LOGLASTMESSAGE. Nothing here computes them, so
		/// their relation to the REPORTINFO action codes is only what the payload supplies.
		/// </summary>
		public class REPORTOPTIONS
		{
			public int 		ERP_LOGFIRSTMESSAGE{ get; set; }
			public int 		ERP_LOGOPENARC{ get; set; }
			public int 		ERP_LOGCLOSEARC{ get; set; }
			public int 		ERP_LOGUSERDATA{ get; set; }
			public int 		ERP_LOGCOLORDATA{ get; set; }
			public int 		ERP_LOGMASKDATA{ get; set; }
			public int 		ERP_LOGPATHDATA{ get; set; }
			public int 		ERP_LOGKEYDATA{ get; set; }
			public int 		ERP_LOGCREATEDOC{ get; set; }
			public int 		ERP_LOGCREATESOR{ get; set; }
			public int 		ERP_LOGEDITDATA{ get; set; }
			public int 		ERP_LOGEDITDOC{ get; set; }
			public int 		ERP_LOGVIEWDOC{ get; set; }
			public int 		ERP_LOGERADOC{ get; set; }
			public int 		ERP_LOGERASOR{ get; set; }
			public int 		ERP_LOGMOVEDOC{ get; set; }
			public int 		ERP_LOGREFDOC{ get; set; }
			public int 		ERP_LOGMOVESOR{ get; set; }
			public int 		ERP_LOGREFSOR{ get; set; }
			public int 		ERP_LOGERAREF{ get; set; }
			public int 		ERP_LOGCOMPLAIN{ get; set; }
			public int 		ERP_LOGCHANGEKIND{ get; set; }
			public int 		ERP_LOGCHANGEKEY{ get; set; }
			public int 		ERP_LOGCHANGEPWD{ get; set; }
			public int 		ERP_LOGATTACHMENT{ get; set; }
			public int 		ERP_LOGDELDOCS{ get; set; }
			public int 		ERP_CREATEFLOWTEMPL{ get; set; }
			public int 		ERP_EDITFLOWTEMPL{ get; set; }
			public int 		ERP_DELFLOWTEMPL{ get; set; }
			public int 		ERP_STARTFLOW{ get; set; }
			public int 		ERP_RECEIVEFLOW{ get; set; }
			public int 		ERP_FORWARDFLOW{ get; set; }
			public int 		ERP_EDITFLOWACTIVE{ get; set; }
			public int 		ERP_DELFLOWACTIVE{ get; set; }
			public int 		ERP_FLOWTIMELIMT{ get; set; }
			public int 		ERP_FLOWERRORYESNO{ get; set; }
			public int 		ERP_CONVERT_FORMAT{ get; set; }
			public int 		ERP_WV{ get; set; }
			public int 		ERP_POSTBOX{ get; set; }
			public int 		ERP_VERSCHIEDEN{ get; set; }
			public int 		ERP_NEWVERT{ get; set; }
			public int 		ERP_DELVERT{ get; set; }
			public int 		ERP_FREEVERT{ get; set; }
			public int 		ERP_REMOVEVERT{ get; set; }
			public int 		ERP_SETVERT{ get; set; }
			public int 		ERP_RESETVERT{ get; set; }
			public int 		ERP_CHECKOUT{ get; set; }
			public int 		ERP_CHECKIN{ get; set; }
			public int 		ERP_SHOWDOC{ get; set; }
			public int 		ERP_SHOWSOR{ get; set; }
			public int 		ERP_PICKPOST{ get; set; }
			public int 		ERP_DELVERSION{ get; set; }
			public int 		ERP_SEARCH{ get; set; }
			public int 		ERP_WRITESESSION{ get; set; }
			public int 		ERP_POSTBARCODE{ get; set; }
			public int 		ERP_DM_READDOC{ get; set; }
			public int 		ERP_CUSTOM{ get; set; }
			public int 		ERP_SUBSTITUTIONS{ get; set; }
			public int 		ERP_LOGASPECTDATA{ get; set; }
			public int 		ERP_NOREPDATA{ get; set; }
			public int 		ERP_ERROR{ get; set; }
			public int 		ERP_LOGLASTMESSAGE{ get; set; }
		}

		/// <summary>
		/// Three ints; missing ones read 0 and compare equal to each other.
		/// </summary>
		public class RESOLVERIGHTS
		{
			public int 		DIRECT{ get; set; }
			public int 		INHERITED{ get; set; }
			public int 		SUBSTITUTION{ get; set; }
		}

		/// <summary>
		/// One string plus one property per group class. Property names keep underscores that the
		/// type names drop, so ACL_ITEM holds an ACLITEM. A group missing from the payload leaves
		/// its property null even when others are set. The selector wrappers and ACLEVERYONE are
		/// reachable only through other groups.
		/// </summary>
		public class Root
		{
			/// <summary>
			/// The only direct string member of Root; every other member is a group object.
			/// </summary>
			public string	STREAM_VERSION{ get; set; }
			public ACCESS 		ACCESS{ get; set; }
			public ACLITEM 		ACL_ITEM{ get; set; }
			public ACTIVITY 		ACTIVITY{ get; set; }
			public ACTIVITYPROJECT 		ACTIVITY_PROJECT{ get; set; }
			public ALERT 		ALERT{ get; set; }
			public ARCHIVINGMODE 		ARCHIVING_MODE{ get; set; }
			public CHECKINUSERS 		CHECKIN_USERS{ get; set; }
			public CHECKOUTUSERS 		CHECKOUT_USERS{ get; set; }
			public COLOR 		COLOR{ get; set; }
			public CONFIGFILE 		CONFIG_FILE{ get; set; }
			public COPYSORD 		COPY_SORD{ get; set; }
			public COUNTERINFO 		COUNTER_INFO{ get; set; }
			public DOCMASK 		DOC_MASK{ get; set; }
			public DOCMASKLINE 		DOC_MASK_LINE{ get; set; }
			public DOCVERSION 		DOC_VERSION{ get; set; }
			public EDITINFO 		EDIT_INFO{ get; set; }
			public EXPORTOPTIONS 		EXPORT_OPTIONS{ get; set; }
			public IMPORTOPTIONS 		IMPORT_OPTIONS{ get; set; }
			public IXEXCEPTION 		IXEXCEPTION{ get; set; }
			public KEYWORD 		KEYWORD{ get; set; }
			public LINKSORD 		LINK_SORD{ get; set; }
			public LOCK 		LOCK{ get; set; }
			public NAVINFO 		NAV_INFO{ get; set; }
			public NOTE 		NOTE{ get; set; }
			public OBJKEY 		OBJ_KEY{ get; set; }
			public PROCESSINFO 		PROCESS_INFO{ get; set; }
			public REMINDER 		REMINDER{ get; set; }
			public REPLSETNAME 		REPL_SET_NAME{ get; set; }
			public REPORT 		REPORT{ get; set; }
			public REPORTINFO 		REPORT_INFO{ get; set; }
			public REPORTMODE 		REPORT_MODE{ get; set; }
			public REPORTOPTIONS 		REPORT_OPTIONS{ get; set; }
			public SEARCHMODE 		SEARCH_MODE{ get; set; }
			public SERVERSTATE 		SERVER_STATE{ get; set; }
			public SESSIONOPTIONS 		SESSION_OPTIONS{ get; set; }
			public SORD 		SORD{ get; set; }
			public SORDHIST 		SORD_HIST{ get; set; }
			public SORDHISTKEY 		SORD_HIST_KEY{ get; set; }
			public SORDTYPE 		SORD_TYPE{ get; set; }
			public SORTORDER 		SORT_ORDER{ get; set; }
			public STOREINFO 		STORE_INFO{ get; set; }
			public TAKENODE 		TAKE_NODE{ get; set; }
			public THESAURUS 		THESAURUS{ get; set; }
			public USERINFO 		USER_INFO{ get; set; }
			public USERPROFILE 		USER_PROFILE{ get; set; }
			public USERTASKPRIORITY 		USER_TASK_PRIORITY{ get; set; }
			public USERTASKSORTORDER 		USER_TASK_SORT_ORDER{ get; set; }
			public VTDOC 		VT_DOC{ get; set; }
			public WORKFLOW 		WORKFLOW{ get; set; }
			public WORKFLOWNODE 		WORKFLOW_NODE{ get; set; }
			public WORKFLOWNODEASSOCTYPE 		WORKFLOW_NODE_ASSOC_TYPE{ get; set; }
			public WORKFLOWTYPE 		WORKFLOW_TYPE{ get; set; }
			/// <summary>
			/// INVALIDATE_CACHE holds the one long in the tree, ALL.
			/// </summary>
			public INVALIDATECACHE 		INVALIDATE_CACHE{ get; set; }
			public WORKFLOWVERSION 		WORKFLOW_VERSION{ get; set; }
			public NOTETEMPLATE 		NOTE_TEMPLATE{ get; set; }
			public NOTEFREEHAND 		NOTE_FREEHAND{ get; set; }
			public ARCHIVESTATISTICSOPTIONS 		ARCHIVE_STATISTICS_OPTIONS{ get; set; }
			public MAPCONFIG 		MAP_CONFIG{ get; set; }
			public MAPDOMAIN 		MAP_DOMAIN{ get; set; }
			public ELOIXOPT 		ELO_IX_OPT{ get; set; }
			public ANY 		ANY{ get; set; }
			public SEARCHTERMS 		SEARCH_TERMS{ get; set; }
			public ADMINMODE 		ADMIN_MODE{ get; set; }
			public FULLTEXTCONFIG 		FULLTEXT_CONFIG{ get; set; }
			public SERVERINFODM 		SERVER_INFO_DM{ get; set; }
			public FINDDIRECT 		FIND_DIRECT{ get; set; }
			public ACTION 		ACTION{ get; set; }
			public FEED 		FEED{ get; set; }
			public TRANSLATETERM 		TRANSLATE_TERM{ get; set; }
			public EVENTBUS 		EVENT_BUS{ get; set; }
			public PREVIEWIMAGEINFO 		PREVIEW_IMAGE_INFO{ get; set; }
			public RESOLVERIGHTS 		RESOLVE_RIGHTS{ get; set; }
			/// <summary>
			/// FIND_ACTIONS_INFO points to a class with no members, so only its null or non-null
			/// state can be observed.
			/// </summary>
			public FINDACTIONSINFO 		FIND_ACTIONS_INFO{ get; set; }
			public SUBSCRIPTION 		SUBSCRIPTION{ get; set; }
			public MAPDATA 		MAP_DATA{ get; set; }
			public MAPHIST 		MAP_HIST{ get; set; }
			public WORKFLOWEXPORTOPTIONS 		WORKFLOW_EXPORT_OPTIONS{ get; set; }
			public WORKFLOWNODEHISTORY 			WORKFLOW_NODE_HISTORY{ get; set; }
			public DOCMASKLINETEMPLATE 			DOC_MASK_LINE_TEMPLATE{ get; set; }
			public PUBLICDOWNLOAD		 		PUBLIC_DOWNLOAD{ get; set; }
			public FILEDATA 					FILE_DATA{ get; set; }
			public OCRINFO 						OCR_INFO{ get; set; }
			public ESEARCHPARAMS 				E_SEARCH_PARAMS{ get; set; }
			public ORGUNITINFO 					ORG_UNIT_INFO{ get; set; }
			public SUBSINFO 					SUBS_INFO{ get; set; }
			public SUBSTITUTION 				SUBSTITUTION{ get; set; }
			public CRYPTINFO 					CRYPT_INFO{ get; set; }
		}

		/// <summary>
		/// AND and EXPRESSION are BSet, while OR and ONE_TERM use their own classes, so the four
		/// selectors are of three different types.
		/// </summary>
		public class SEARCHMODE
		{
			public string	bsetAND{ get; set; }
			public string	bsetOR{ get; set; }
			public string	bsetONE_TERM{ get; set; }
			public string	bsetEXPRESSION{ get; set; }
			public BSet 	AND{ get; set; }
			public OR 		OR{ get; set; }
			public ONETERM 	ONE_TERM{ get; set; }
			public BSet 	EXPRESSION{ get; set; }
		}
		
		/// <summary>
		/// Three ints; if all are missing they read 0 and compare equal.
		/// </summary>
		public class SEARCHTERMS
		{
			public int 		TERMS{ get; set; }
			public int 		SYNONYMS{ get; set; }
			public int 		CORRECTION{ get; set; }
		}
		
		/// <summary>
		/// Three STOREMODE_ ints; missing ones read 0.
		/// </summary>
		public class SERVERINFODM
		{
			public int 		STOREMODE_BASEPATH_MASK{ get; set; }
			public int 		STOREMODE_BASEPATH_FILL_UP{ get; set; }
			public int 		STOREMODE_BASEPATH_ROUNDROBIN{ get; set; }
		}
		
		/// <summary>
		/// mbAction pairs with lnAction; mbActionId, mbSubKey and mbAllMembers have no ln partner.
		/// </summary>
		public class SERVERSTATE
		{
			public string	mbActionId{ get; set; }
			public string	mbSubKey{ get; set; }
			public string	mbAction{ get; set; }
			public int 		lnAction{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Option-name strings plus four SESSION_ ints. The DOWNLOAD_URL_TYPE_ names and the
		/// PUBLIC_DOWNLOAD_ names are separate keys; nothing here links them.
		/// </summary>
		public class SESSIONOPTIONS
		{
			public string	CLIENT_APP_NAME{ get; set; }
			public string	CLIENT_APP_VERSION{ get; set; }
			public string	CLIENT_APP_TYPE{ get; set; }
			public string	TYPE_PARTNER_APPLICATION{ get; set; }
			public string	APP_TYPE_MINI_CLIENT{ get; set; }
			public string	DB_ESCAPE_CHAR{ get; set; }
			public string	DB_WILDCARDS{ get; set; }
			public string	DIRECT_DM_ACCESS{ get; set; }
			public string	ENCRYPT_DOCUMENTS{ get; set; }
			public string	DECRYPT_DOCUMENTS{ get; set; }
			public string	TRANSLATE_TERMS{ get; set; }
			public string	ISO_DATE_WITH_DELIMS{ get; set; }
			public string	START_DOCMASK_WORKFLOWS{ get; set; }
			public string	ACTIVE_ROLES{ get; set; }
			/// <summary>
			/// The only ints in this class. If all four are missing they read 0 and a single value
			/// matches each of them.
			/// </summary>
			public int 		SESSION_FROM_IX{ get; set; }
			public int 		SESSION_FROM_AM{ get; set; }
			public int 		SESSION_ADD{ get; set; }
			public int 		SESSION_FROM_AM_ADD{ get; set; }
			public string	IX_URL_BASE{ get; set; }
			public string	DOC_URL_BASE{ get; set; }
			public string	DOWNLOAD_URL_TYPE{ get; set; }
			public string	DOWNLOAD_URL_TYPE_TEMPORARY{ get; set; }
			public string	DOWNLOAD_URL_TYPE_PERSISTENT{ get; set; }
			public string	DOWNLOAD_URL_TYPE_PUBLIC{ get; set; }
			public string	DOWNLOAD_URL_TYPE_PUBLIC_VERSION{ get; set; }
			public string	PUBLIC_DOWNLOAD_COUNT{ get; set; }
			public string	PUBLIC_DOWNLOAD_EXPIREDTIME{ get; set; }
			public string	APPLY_ALL_BLACKENINGS{ get; set; }
			public string	DISABLE_CHANGE_INFO_PROTECTION{ get; set; }
			public string	HANDLE_IX_SERVER_EVENTS{ get; set; }
			public string	HTTP_SESSION_IX_CONNECTION{ get; set; }
			public string	HTTP_SESSION_TICKET{ get; set; }
			public string	TICKET_FROM_COOKIE{ get; set; }
		}
		
		/// <summary>
		/// Single-string selector used by CHECKOUTUSERS.SESSION_USERS.
		/// </summary>
		public class SESSIONUSERS
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// Single-string selector used by CHECKOUTUSERS.SESSION_USERS_RAW; a distinct type from
		/// SESSIONUSERS despite the same shape.
		/// </summary>
		public class SESSIONUSERSRAW
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// Has two uses. LOCK.SORD uses it as a selector through its first member, bset, and
		/// Root.SORD uses it for member names, selectors, LBT_ ints, GUID_ strings and ELOINDEX_
		/// strings. Only the members filled under each key are set, so the same type can arrive
		/// mostly null in one place and mostly filled in the other.
		/// </summary>
		public class SORD
		{
			public string	bset{ get; set; }
			public string	mbAclItems{ get; set; }
			public string	mbReplSet{ get; set; }
			public string	mbReplNames{ get; set; }
			public string	mbObjKeys{ get; set; }
			public string	mbDocVersionMembers{ get; set; }
			public string	mbSmallDocumentContent{ get; set; }
			public string	mbPreview{ get; set; }
			public string	mbPhysPath{ get; set; }
			public string	mbParentIds{ get; set; }
			public string	mbLinks{ get; set; }
			public string	mbRefPaths{ get; set; }
			public string	mbAttVersionMembers{ get; set; }
			public string	mbContentStream{ get; set; }
			public string	mbIDateIso{ get; set; }
			public string	mbXDateIso{ get; set; }
			public string	mbDelDateIso{ get; set; }
			public string	mbDeleted{ get; set; }
			public string	mbDetails{ get; set; }
			public string	mbDocVersion{ get; set; }
			public string	mbHiddenText{ get; set; }
			public string	mbLinksComeIn{ get; set; }
			public string	mbLinksGoOut{ get; set; }
			public string	mbOwnerName{ get; set; }
			public string	mbDesc{ get; set; }
			public string	mbReadOnlyMembers{ get; set; }
			public string	mbWriteOnlyMembers{ get; set; }
			public int 		lnDesc{ get; set; }
			public string	mbAllMembers{ get; set; }
			public string	mbAllMembersLazy{ get; set; }
			public string	mbLeanMembers{ get; set; }
			public string	mbReplMembers{ get; set; }
			public string	mbMinMembers{ get; set; }
			public string	mbAspectObjects{ get; set; }
			/// <summary>
			/// LBT_DOCUMENT and LBT_DOCUMENT_MAX are separate ints; nothing here checks that the
			/// second is at least the first.
			/// </summary>
			public int 		LBT_DOCUMENT{ get; set; }
			public int 		LBT_DOCUMENT_MAX{ get; set; }
			public int 		LBT_ARCHIVE{ get; set; }
			public int 		TYPE_USER_FOLDER{ get; set; }
			public int 		ATTACHMENT_FLAG_IN_DOCHISTORY{ get; set; }
			/// <summary>
			/// mbAll, mbOnlyId and mbOnlyLock are BSetSordZ; mbLean, mbAllIndex, mbMin, mbOnlyGuid,
			/// mbOnlyUnlock, mbMinDocVersion, mbCheckout and mbCheckoutPreview are plain BSet.
			/// </summary>
			public BSetSordZ mbAll{ get; set; }
			public BSet 	mbLean{ get; set; }
			public BSet 	mbAllIndex{ get; set; }
			public BSet 	mbMin{ get; set; }
			public BSetSordZ mbOnlyId{ get; set; }
			public BSet 	mbOnlyGuid{ get; set; }
			public BSetSordZ mbOnlyLock{ get; set; }
			public BSet 	mbOnlyUnlock{ get; set; }
			public BSet 	mbMinDocVersion{ get; set; }
			public BSet 	mbCheckout{ get; set; }
			public BSet 	mbCheckoutPreview{ get; set; }
			/// <summary>
			/// A delimiter held as a string. Splitting on it needs it non-null and needs a
			/// string-separator overload of Split.
			/// </summary>
			public string	DESC_DELIM{ get; set; }
			public string	GUID_REPLICATION_BASE{ get; set; }
			public string	GUID_SCRIPTING_BASE{ get; set; }
			public string	GUID_IX_SCRIPTING_BASE{ get; set; }
			public string	GUID_ADMINISTRATION_BASE{ get; set; }
			public string	GUID_COLD_BACKGROUND_IMAGES{ get; set; }
			public string	GUID_WIN_SCRIPTING_BASE{ get; set; }
			public string	GUID_WORKFLOW_ICONS_BASE{ get; set; }
			/// <summary>
			/// The GUID_WFNODE_ICON_ strings are separate keys. Nothing ties them to the
			/// WORKFLOWNODE.TYPE_ ints, so matching an icon to a node type is left to calling code.
			/// </summary>
			public string	GUID_WFNODE_ICON_BEGINNODE{ get; set; }
			public string	GUID_WFNODE_ICON_PERSONNODE{ get; set; }
			public string	GUID_WFNODE_ICON_IFNODE{ get; set; }
			public string	GUID_WFNODE_ICON_COLLECTNODE{ get; set; }
			public string	GUID_WFNODE_ICON_TERMINATE{ get; set; }
			public string	GUID_WFNODE_ICON_CYCLE_BEGIN{ get; set; }
			public string	GUID_WFNODE_ICON_CYCLE_END{ get; set; }
			public string	GUID_WFNODE_ICON_SET_SERVER_ID{ get; set; }
			public string	GUID_WFNODE_ICON_SPLITNODE{ get; set; }
			public string	GUID_USERS_FOLDER{ get; set; }
			public string	GUID_TEXTREADER_FOLDER{ get; set; }
			public string	GUID_TRNOTCONV_FOLDER{ get; set; }
			public string	GUID_APPS_FOLDER{ get; set; }
			public string	ELOINDEX_USER_FOLDER_DATA{ get; set; }
			public string	ELOINDEX_USER_FOLDER_DATA_PROFILE{ get; set; }
			public string	ELOINDEX_USER_FOLDER_PRIVATE{ get; set; }
			public string	ELOINDEX_USER_FOLDER_INBOX{ get; set; }
			/// <summary>
			/// Member strings, mostly with ln partners. The Iso-suffixed date members near the top
			/// of this class have no ln partner.
			/// </summary>
			public string	mbId{ get; set; }
			public string	mbGuid{ get; set; }
			public int 		lnGuid{ get; set; }
			public string	mbParentId{ get; set; }
			public string	mbType{ get; set; }
			public string	mbFlags{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbSReg{ get; set; }
			public int 		lnSReg{ get; set; }
			public string	mbIDate{ get; set; }
			public string	mbXDate{ get; set; }
			public string	mbKey{ get; set; }
			public string	mbKind{ get; set; }
			public string	mbPath{ get; set; }
			public string	mbInfo{ get; set; }
			public string	mbMask{ get; set; }
			public string	mbDoc{ get; set; }
			public string	mbSig{ get; set; }
			public string	mbAtt{ get; set; }
			public string	mbOwnerId{ get; set; }
			public string	mbLockId{ get; set; }
			public string	mbStatus{ get; set; }
			public string	mbHistCount{ get; set; }
			public string	mbInternalDesc{ get; set; }
			public int 		lnInternalDesc{ get; set; }
			public string	mbChildCount{ get; set; }
			public string	mbDelDate{ get; set; }
			public string	mbSyncDateLoc{ get; set; }
			public string	mbSyncDateRem{ get; set; }
			public string	mbVtRep{ get; set; }
			public string	mbAcl{ get; set; }
			public int 		lnAcl{ get; set; }
			public string	mbTStamp{ get; set; }
			public int 		lnTStamp{ get; set; }
			public string	mbSName{ get; set; }
			public int 		lnSName{ get; set; }
			public string	mbSDesc{ get; set; }
			public int 		lnSDesc{ get; set; }
			public string	mbDeleteDate{ get; set; }
			public string	mbLockIdSord{ get; set; }
			public string	mbLockIdDoc{ get; set; }
			public string	mbTStampSync{ get; set; }
			public int 		lnTStampSync{ get; set; }
			public string	mbTStampAcl{ get; set; }
			public int 		lnTStampAcl{ get; set; }
			public string	mbTStampAclSync{ get; set; }
			public int 		lnTStampAclSync{ get; set; }
			public string	mbDeleteUser{ get; set; }
			public string	mbEncryptionSet{ get; set; }
		}
		
		/// <summary>
		/// SRC_ ints, then history member strings. MAPHIST has much the same member names but uses
		/// mbMapGuid and mbUserId where this class has mbObjGuid and mbUserNo.
		/// </summary>
		public class SORDHIST
		{
			public int 		SRC_NONE{ get; set; }
			public int 		SRC_CLIENT{ get; set; }
			public int 		SRC_OLE{ get; set; }
			public int 		SRC_IGW{ get; set; }
			public int 		SRC_XML{ get; set; }
			public int 		SRC_SAP{ get; set; }
			public int 		SRC_IX{ get; set; }
			public int 		SRC_REPL{ get; set; }
			public int 		SRC_SYNC{ get; set; }
			public string	mbHistGuid{ get; set; }
			public int 		lnHistGuid{ get; set; }
			public string	mbTimeStampUTC{ get; set; }
			public int 		lnTimeStampUTC{ get; set; }
			public string	mbObjGuid{ get; set; }
			public int 		lnObjGuid{ get; set; }
			public string	mbUserNo{ get; set; }
			public string	mbUserName{ get; set; }
			public int 		lnUserName{ get; set; }
			public string	mbHistSource{ get; set; }
			public string	mbTimeStampLocal{ get; set; }
			public int 		lnTimeStampLocal{ get; set; }
			public string	mbWorkStation{ get; set; }
			public int 		lnWorkStation{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// ID_ ints paired by suffix with NAME_ strings, starting with ID_RESERVED_MIN, which has
		/// no NAME_ partner.
		/// </summary>
		public class SORDHISTKEY
		{
			public int 		ID_RESERVED_MIN{ get; set; }
			public int 		ID_SORD_NAME{ get; set; }
			public string	NAME_SORD_NAME{ get; set; }
			public int 		ID_SORD_XDATE{ get; set; }
			public string	NAME_SORD_XDATE{ get; set; }
			public int 		ID_SORD_DESC{ get; set; }
			public string	NAME_SORD_DESC{ get; set; }
			public int 		ID_DOCMASK_NAME{ get; set; }
			public string	NAME_DOCMASK_NAME{ get; set; }
			public int 		ID_SORD_ACL{ get; set; }
			public string	NAME_SORD_ACL{ get; set; }
			public int 		ID_SORD_DELDATE{ get; set; }
			public string	NAME_SORD_DELDATE{ get; set; }
			public string	mbHistGuid{ get; set; }
			public int 		lnHistGuid{ get; set; }
			public string	mbKeyNo{ get; set; }
			public string	mbKeyName{ get; set; }
			public int 		lnKeyName{ get; set; }
			public string	mbKeyData{ get; set; }
			public int 		lnKeyData{ get; set; }
			public string	mbKeyDataDesc{ get; set; }
			public int 		lnKeyDataDesc{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Two type limits, image-format member strings, thirteen plain BSet selectors and one GUID
		/// string. MAX_FOLDER_TYPES and MAX_DOCUMENT_TYPES read 0 when missing.
		/// </summary>
		public class SORDTYPE
		{
			public int 		MAX_FOLDER_TYPES{ get; set; }
			public int 		MAX_DOCUMENT_TYPES{ get; set; }
			public string	mbIdNameExt{ get; set; }
			public string	mbIconMember{ get; set; }
			public string	mbWorkflowIconMember{ get; set; }
			public string	mbDisabledIconMember{ get; set; }
			public string	mbJPG{ get; set; }
			public string	mbBMP{ get; set; }
			public string	mbICO{ get; set; }
			public string	mbPNG{ get; set; }
			public BSet 	mbNoIcons{ get; set; }
			public BSet 	mbIconJPG{ get; set; }
			public BSet 	mbIconBMP{ get; set; }
			public BSet 	mbIconICO{ get; set; }
			public BSet 	mbIconPNG{ get; set; }
			public BSet 	mbIconsJPG{ get; set; }
			public BSet 	mbIconsBMP{ get; set; }
			public BSet 	mbIconsICO{ get; set; }
			public BSet 	mbIconsPNG{ get; set; }
			public BSet 	mbAllJPG{ get; set; }
			public BSet 	mbAllBMP{ get; set; }
			public BSet 	mbAllICO{ get; set; }
			public BSet 	mbAllPNG{ get; set; }
			public string	GUID_SORD_TYPE_ICONS{ get; set; }
		}
		
		/// <summary>
		/// Sort-order ints. The I-prefixed names (IXDATE, IIDATE, IALPHA, IUSERNAME) are separate
		/// values beside their plain forms, not derived from them.
		/// </summary>
		public class SORTORDER
		{
			public int 		MANUAL{ get; set; }
			public int 		ALPHA{ get; set; }
			public int 		XDATE{ get; set; }
			public int 		IDATE{ get; set; }
			public int 		IXDATE{ get; set; }
			public int 		IIDATE{ get; set; }
			public int 		IALPHA{ get; set; }
			public int 		DEFAULT{ get; set; }
			public int 		NONE{ get; set; }
			public int 		USERNAME{ get; set; }
			public int 		IUSERNAME{ get; set; }
		}
		
		/// <summary>
		/// SP_, FLAG_ and CLOUD_ ints plus two strings, DMPATH_ELOSYS and NO_FILE_ENCRYPTION.
		/// </summary>
		public class STOREINFO
		{
			public int 		SP_FLAT{ get; set; }
			public int 		SP_64K{ get; set; }
			public int 		SP_16{ get; set; }
			public int 		SP_4K{ get; set; }
			public int 		SP_1K{ get; set; }
			public int 		SP_FULL{ get; set; }
			public int 		SP_MD5_HASH{ get; set; }
			public int 		SP_CENTERA{ get; set; }
			public int 		SP_TSM{ get; set; }
			public int 		SP_REL_FILE_PATH{ get; set; }
			public int 		SP_ACTIVATOR{ get; set; }
			public int 		SP_S3{ get; set; }
			public int 		SP_S3_EXTERNAL{ get; set; }
			public int 		FLAG_ELO5_PATH_CHANGED{ get; set; }
			public int 		FLAG_ELO5_PATH_PROTECTED{ get; set; }
			public int 		FLAG_ELO5_NO_NT_SECURITY{ get; set; }
			public int 		FLAG_BACKUP{ get; set; }
			public int 		FLAG_READONLY{ get; set; }
			public int 		FLAG_NO_RESTORE{ get; set; }
			public int 		FLAG_WORM{ get; set; }
			public string	DMPATH_ELOSYS{ get; set; }
			public int 		CLOUD_MINIO{ get; set; }
			public int 		CLOUD_S3{ get; set; }
			public int 		CLOUD_GOOGLE{ get; set; }
			public string	NO_FILE_ENCRYPTION{ get; set; }
		}
		
		/// <summary>
		/// Single-string selector used by CHECKOUTUSERS.SUBADMINS.
		/// </summary>
		public class SUBADMINS
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// One BSetSordZ selector, then mb strings with ln partners and mbAllMembers.
		/// </summary>
		public class SUBSCRIPTION
		{
			public BSetSordZ mbAll{ get; set; }
			public string	mbUserGuid{ get; set; }
			public int 		lnUserGuid{ get; set; }
			public string	mbWatchGuid{ get; set; }
			public int 		lnWatchGuid{ get; set; }
			public string	mbCreateDateIso{ get; set; }
			public int 		lnCreateDateIso{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Six strings and no ln partners; each is null when missing.
		/// </summary>
		public class SUBSINFO
		{
			public string	mbSubsId{ get; set; }
			public string	mbSubsName{ get; set; }
			public string	mbUserId{ get; set; }
			public string	mbUserName{ get; set; }
			public string	mbActiveId{ get; set; }
			public string	mbInheritRights{ get; set; }
		}
		
		/// <summary>
		/// Strings first, then ln ints grouped at the end, each matching an mb member by suffix.
		/// This class spells mbTstamp and lnTstamp with a lower-case s, unlike the mbTStamp used
		/// elsewhere, so shared code must use each class's own spelling.
		/// </summary>
		public class SUBSTITUTION
		{
			public string	mbUserName{ get; set; }
			public string	mbSubstituteName{ get; set; }
			public string	mbCreatorName{ get; set; }
			public string	mbSubstituionPeriods{ get; set; }
			public string	mbStatus{ get; set; }
			public string	mbLockName{ get; set; }
			public string	mbSubstituteType{ get; set; }
			public string	mbAllMembers{ get; set; }
			public BSetSordZ mbAll{ get; set; }
			public string	mbGuid{ get; set; }
			public string	mbUserId{ get; set; }
			public string	mbSubstituteId{ get; set; }
			public string	mbCreatorId{ get; set; }
			public string	mbSettings{ get; set; }
			public string	mbGroupsToInheritRights{ get; set; }
			public string	mbForwardedTo{ get; set; }
			public string	mbForwardedFrom{ get; set; }
			public string	mbMessage{ get; set; }
			public string	mbLockId{ get; set; }
			public string	mbTstamp{ get; set; }
			public string	mbTstampsync{ get; set; }
			public string	mbForwardedBy{ get; set; }
			public string	mbAllMembersDB{ get; set; }
			public int 		lnGuid{ get; set; }
			public int 		lnGroupsToInheritRights{ get; set; }
			public int 		lnForwardedTo{ get; set; }
			public int 		lnForwardedFrom{ get; set; }
			public int 		lnMessage{ get; set; }
			public int 		lnTstamp{ get; set; }
			public int 		lnTstampsync{ get; set; }
			public int 		lnForwardedBy{ get; set; }
		}
		
		/// <summary>
		/// Three ints; if the payload leaves out all three, each reads 0 and they compare equal.
		/// </summary>
		public class TAKENODE
		{
			public int 		DEFAULT{ get; set; }
			public int 		RESET_DEPARTMENT2{ get; set; }
			public int 		RESET_IN_USE_DATE{ get; set; }
		}
		
		/// <summary>
		/// Single-string selector used by WORKFLOWTYPE.TEMPLATE; not derived from BSet.
		/// </summary>
		public class TEMPLATE
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// Member strings; mbData and mbCompare have ln partners, and mbGroupId, mbPrio and
		/// mbListId do not.
		/// </summary>
		public class THESAURUS
		{
			public string	mbGroupId{ get; set; }
			public string	mbPrio{ get; set; }
			public string	mbData{ get; set; }
			public int 		lnData{ get; set; }
			public string	mbCompare{ get; set; }
			public int 		lnCompare{ get; set; }
			public string	mbListId{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// One GUID string, one list and one ln int.
		/// </summary>
		public class TRANSLATETERM
		{
			public string	GUID_SYSTEM_LANGUAGES{ get; set; }
			/// <summary>
			/// A List&lt;string&gt; that reads null, not empty, when missing; check it before
			/// iterating or reading Count.
			/// </summary>
			public List<string>	TASKIDS_FOR_SYSTEM_LANGUAGES{ get; set; }
			public int 		lnTermLang{ get; set; }
		}
		
		/// <summary>
		/// Limits and ids as ints, well-known ids and GUIDs as strings, then the LDAP_PROP_ and
		/// LDAP_KEY_ strings, then member strings.
		/// </summary>
		public class USERINFO
		{
			public int 		MAX_USERPROP{ get; set; }
			/// <summary>
			/// PROP_USERDEFINED_1 to PROP_USERDEFINED_5 are five numbered ints, 1 through 5, not an
			/// array.
			/// </summary>
			public int 		PROP_USERDEFINED_1{ get; set; }
			public int 		PROP_USERDEFINED_2{ get; set; }
			public int 		PROP_USERDEFINED_3{ get; set; }
			public int 		PROP_USERDEFINED_4{ get; set; }
			public int 		PROP_USERDEFINED_5{ get; set; }
			public int 		MAX_KEY{ get; set; }
			public int 		MAX_USERS{ get; set; }
			public int 		MAX_GROUPS{ get; set; }
			public int 		MAX_PERSISTENT_GROUPS{ get; set; }
			public int 		TYPE_USER{ get; set; }
			public int 		TYPE_GROUP{ get; set; }
			public int 		TYPE_USERID_OWNER{ get; set; }
			public int 		MAX_NAME{ get; set; }
			public int 		PROP_NAME_OS{ get; set; }
			public int 		PROP_NAME_EMAIL{ get; set; }
			public int 		PROP_ACTION{ get; set; }
			public string	PROP_ACTION_USER_SHOULD_CHANGE_PASSWORD{ get; set; }
			public string	PROP_ACTION_USER_MUST_CHANGE_PASSWORD{ get; set; }
			public string	PROP_ACTION_END_PASSWORD_DATE{ get; set; }
			public int 		PROP_GUID{ get; set; }
			public int 		lnName{ get; set; }
			public int 		lnPwd{ get; set; }
			public int 		lnDesc{ get; set; }
			public int 		lnUserProp{ get; set; }
			public int 		lnLdapPropKey{ get; set; }
			public int 		lnLdapPropValue{ get; set; }
			/// <summary>
			/// The ID_ ints and GUID_ strings come from separate keys; nothing here checks that an
			/// id and a GUID for the same entity agree.
			/// </summary>
			public int 		ID_EVERYONE_GROUP{ get; set; }
			public int 		ID_ADMINISTRATOR{ get; set; }
			public int 		ID_ADMINISTRATORS_GROUP{ get; set; }
			public string	GUID_EVERYONE_GROUP{ get; set; }
			public string	GUID_ADMINISTRATOR{ get; set; }
			public string	GUID_ELOSERVICE{ get; set; }
			public string	PWD_VALUE_IGNORE{ get; set; }
			/// <summary>
			/// The LDAP_PROP_ and LDAP_KEY_ lists share thirty-three suffixes. LDAP_KEY_DOMAIN and
			/// LDAP_KEY_MANAGER have no LDAP_PROP_ partner, so code mapping one series onto the
			/// other must allow for those two.
			/// </summary>
			public string	LDAP_PROP_CN{ get; set; }
			public string	LDAP_PROP_DISTINGUISHED_NAME{ get; set; }
			public string	LDAP_PROP_DISPLAY_NAME{ get; set; }
			public string	LDAP_PROP_NAME{ get; set; }
			public string	LDAP_PROP_PROXY_ADDRESSES{ get; set; }
			public string	LDAP_PROP_USER_ACCOUNT_CONTROL{ get; set; }
			public string	LDAP_PROP_SAM_ACCOUNT_NAME{ get; set; }
			public string	LDAP_PROP_SAM_ACCOUNT_TYPE{ get; set; }
			public string	LDAP_PROP_USER_PRINCIPAL_NAME{ get; set; }
			public string	LDAP_PROP_OBJECT_CATEGORY{ get; set; }
			public string	LDAP_PROP_MAIL_NICK_NAME{ get; set; }
			public string	LDAP_PROP_OBJECT_GUID{ get; set; }
			public string	LDAP_PROP_OBJECT_SID{ get; set; }
			public string	LDAP_PROP_MS_EXCHANGE_MAILBOX_GUID{ get; set; }
			public string	LDAP_PROP_GROUP_TYPE{ get; set; }
			public string	LDAP_PROP_FQDN{ get; set; }
			public string	LDAP_PROP_ONLINE{ get; set; }
			public string	LDAP_PROP_OBJECT_CLASS{ get; set; }
			public string	LDAP_PROP_MEMBER_OF{ get; set; }
			public string	LDAP_PROP_LEGACY_EXCHANGE_DN{ get; set; }
			public string	LDAP_PROP_MAIL{ get; set; }
			public string	LDAP_PROP_EXCH_HIDE_FROM_ADDRESS_LISTS{ get; set; }
			public string	LDAP_PROP_EXCH_RECIPIENT_TYPE_DETAILS{ get; set; }
			public string	LDAP_PROP_EXCH_RECIPIENT_DISPLAY_TYPE{ get; set; }
			public string	LDAP_PROP_EXCH_DELEGATE_LIST_LINK{ get; set; }
			public string	LDAP_PROP_EXCH_PUBFOLDER_MAILBOX{ get; set; }
			public string	LDAP_PROP_ADMIN_DISPLAY_NAME{ get; set; }
			public string	LDAP_PROP_EXCH_JOURNAL_RCPT{ get; set; }
			public string	LDAP_PROP_EXCH_OWNING_SERVER{ get; set; }
			public string	LDAP_PROP_ONLINE_MAIL{ get; set; }
			public string	LDAP_PROP_ONLINE_RECIPIENT_TYPE_DETAILS{ get; set; }
			public string	LDAP_PROP_ONLINE_GUID{ get; set; }
			public string	LDAP_PROP_ONLINE_MAILBOX_ENABLED{ get; set; }
			public string	LDAP_KEY_CN{ get; set; }
			public string	LDAP_KEY_DISTINGUISHED_NAME{ get; set; }
			public string	LDAP_KEY_DISPLAY_NAME{ get; set; }
			public string	LDAP_KEY_NAME{ get; set; }
			public string	LDAP_KEY_PROXY_ADDRESSES{ get; set; }
			public string	LDAP_KEY_USER_ACCOUNT_CONTROL{ get; set; }
			public string	LDAP_KEY_SAM_ACCOUNT_NAME{ get; set; }
			public string	LDAP_KEY_SAM_ACCOUNT_TYPE{ get; set; }
			public string	LDAP_KEY_USER_PRINCIPAL_NAME{ get; set; }
			public string	LDAP_KEY_OBJECT_CATEGORY{ get; set; }
			public string	LDAP_KEY_MAIL_NICK_NAME{ get; set; }
			public string	LDAP_KEY_OBJECT_GUID{ get; set; }
			public string	LDAP_KEY_OBJECT_SID{ get; set; }
			public string	LDAP_KEY_MS_EXCHANGE_MAILBOX_GUID{ get; set; }
			public string	LDAP_KEY_GROUP_TYPE{ get; set; }
			public string	LDAP_KEY_FQDN{ get; set; }
			public string	LDAP_KEY_ONLINE{ get; set; }
			public string	LDAP_KEY_OBJECT_CLASS{ get; set; }
			public string	LDAP_KEY_MEMBER_OF{ get; set; }
			public string	LDAP_KEY_LEGACY_EXCHANGE_DN{ get; set; }
			public string	LDAP_KEY_MAIL{ get; set; }
			public string	LDAP_KEY_EXCH_HIDE_FROM_ADDRESS_LISTS{ get; set; }
			public string	LDAP_KEY_EXCH_RECIPIENT_TYPE_DETAILS{ get; set; }
			public string	LDAP_KEY_EXCH_RECIPIENT_DISPLAY_TYPE{ get; set; }
			public string	LDAP_KEY_EXCH_DELEGATE_LIST_LINK{ get; set; }
			public string	LDAP_KEY_EXCH_PUBFOLDER_MAILBOX{ get; set; }
			public string	LDAP_KEY_ADMIN_DISPLAY_NAME{ get; set; }
			public string	LDAP_KEY_EXCH_JOURNAL_RCPT{ get; set; }
			public string	LDAP_KEY_EXCH_OWNING_SERVER{ get; set; }
			public string	LDAP_KEY_ONLINE_MAIL{ get; set; }
			public string	LDAP_KEY_ONLINE_RECIPIENT_TYPE_DETAILS{ get; set; }
			public string	LDAP_KEY_ONLINE_GUID{ get; set; }
			public string	LDAP_KEY_ONLINE_MAILBOX_ENABLED{ get; set; }
			public string	LDAP_KEY_DOMAIN{ get; set; }
			/// <summary>
			/// UNLOCK_ARCHIVE sits between the LDAP_KEY_ members but has neither LDAP prefix.
			/// </summary>
			public string	UNLOCK_ARCHIVE{ get; set; }
			public string	LDAP_KEY_MANAGER{ get; set; }
			/// <summary>
			/// Member strings without ln partners here; this class's ln ints (lnName, lnPwd, lnDesc
			/// and the others) are declared above, apart from these strings.
			/// </summary>
			public string	mbId{ get; set; }
			public string	mbParent{ get; set; }
			public string	mbType{ get; set; }
			public string	mbName{ get; set; }
			public string	mbDesc{ get; set; }
			public string	mbFlags{ get; set; }
			public string	mbPwd{ get; set; }
			public string	mbKeylist{ get; set; }
			public string	mbGroupList{ get; set; }
			public string	mbUserProps{ get; set; }
			public string	mbSessions{ get; set; }
			public string	mbGuid{ get; set; }
			public string	mbLastLoginIso{ get; set; }
			public string	mbSuperiorId{ get; set; }
			public string	mbFlags2{ get; set; }
			public string	mbOrgUnitIds{ get; set; }
			public string	mbTStamp{ get; set; }
			public string	mbLdapProperties{ get; set; }
			public string	mbTStampSync{ get; set; }
			public string	mbPackageName{ get; set; }
		}
		
		/// <summary>
		/// Date-format and KEY_ name strings, then two ln ints that read 0 when missing.
		/// </summary>
		public class USERPROFILE
		{
			public string	DATE_FORMAT{ get; set; }
			public string	SORD_DATE_FORMAT{ get; set; }
			public string	SORD_IDATE_FORMAT{ get; set; }
			public string	SORD_XDATE_FORMAT{ get; set; }
			public string	SORD_DELDATE_FORMAT{ get; set; }
			public string	DOC_VERSION_DATE_FORMAT{ get; set; }
			public string	DOC_VERSION_CREATE_FORMAT{ get; set; }
			public string	DOC_VERSION_ACCESS_FORMAT{ get; set; }
			public string	DOC_VERSION_UPDATE_FORMAT{ get; set; }
			public string	USERID_ALL{ get; set; }
			public string	KEY_EXTEND_DOCUMENT_ACCESS_IN_WORKFLOW{ get; set; }
			public string	KEY_PASSWORD_RULES{ get; set; }
			public string	KEY_PASSWORD_VALID_DAYS{ get; set; }
			public string	KEY_ARCHIVE_LANGUAGE{ get; set; }
			public string	KEY_FEED_SUBSCRIBE_MYDOC{ get; set; }
			public string	KEY_FEED_SUBSCRIBE_MYFOLDER{ get; set; }
			public string	KEY_FEED_SUBSCRIBE_NEWVERSION{ get; set; }
			public string	KEY_FEED_SUBSCRIBE_NEWCOMMENT{ get; set; }
			public string	KEY_PREFIX_FULLTEXT_SEARCH_OPTIONS{ get; set; }
			public string	KEY_DEFAULT_DOCMASK_DOC{ get; set; }
			public string	KEY_DEFAULT_DOCMASK_FOLDER{ get; set; }
			public string	KEY_SERVER_ID{ get; set; }
			public string	KEY_PREFIX_SYSTEM_ENCRYPTION_PASSWORD{ get; set; }
			public int 		lnKey{ get; set; }
			public int 		lnValue{ get; set; }
		}
		
		/// <summary>
		/// First of seven USERSOF classes used by CHECKOUTUSERS. Each is its own type holding one
		/// bset string, with no shared base among them or with BSet.
		/// </summary>
		public class USERSOFGROUP
		{
			public string	bset{ get; set; }
		}
		
		public class USERSOFGROUPRAW
		{
			public string	bset{ get; set; }
		}
		
		public class USERSOFGROUPRECURSIVE
		{
			public string	bset{ get; set; }
		}
		
		public class USERSOFGROUPRECURSIVERAW
		{
			public string	bset{ get; set; }
		}
		
		public class USERSOFSUBADMIN
		{
			public string	bset{ get; set; }
		}
		
		public class USERSOFSUPERIOR
		{
			public string	bset{ get; set; }
		}
		
		public class USERSOFSUPERIORORSUBADMIN
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// Four separate ints. Math.Clamp(p, MIN, MAX) throws ArgumentException if MIN ends up
		/// greater than MAX, and with both missing every p clamps to 0.
		/// </summary>
		public class USERTASKPRIORITY
		{
			public int 		MIN{ get; set; }
			public int 		MAX{ get; set; }
			public int 		HIGHEST{ get; set; }
			public int 		LOWEST{ get; set; }
		}
		
		/// <summary>
		/// Seven bset strings but six objects: bsetFLAG_SORT_ORDER_INV has no object form.
		/// PRIORITY_DATE_NAME and its _INV partner use their own classes, while the other four
		/// objects are BSet.
		/// </summary>
		public class USERTASKSORTORDER
		{
			public string	bsetPRIORITY_DATE_NAME{ get; set; }
			public string	bsetDATE_PRIORITY_NAME{ get; set; }
			public string	bsetNAME_PRIORITY_DATE{ get; set; }
			public string	bsetFLAG_SORT_ORDER_INV{ get; set; }
			public string	bsetPRIORITY_DATE_NAME_INV{ get; set; }
			public string	bsetDATE_PRIORITY_NAME_INV{ get; set; }
			public string	bsetNAME_PRIORITY_DATE_INV{ get; set; }
			public PRIORITYDATENAME 	PRIORITY_DATE_NAME{ get; set; }
			public BSet 	DATE_PRIORITY_NAME{ get; set; }
			public BSet 	NAME_PRIORITY_DATE{ get; set; }
			public PRIORITYDATENAMEINV 	PRIORITY_DATE_NAME_INV{ get; set; }
			public BSet 	DATE_PRIORITY_NAME_INV{ get; set; }
			public BSet 	NAME_PRIORITY_DATE_INV{ get; set; }
		}
		
		/// <summary>
		/// Single-string selector used by REPORTMODE.VERBOSE; not derived from BSet.
		/// </summary>
		public class VERBOSE
		{
			public string	bset{ get; set; }
		}
		
		/// <summary>
		/// Four strings and no ints.
		/// </summary>
		public class VTDOC
		{
			public string	mbObjId{ get; set; }
			public string	mbDocId{ get; set; }
			public string	mbCode{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// MAX_SUBNODES, member strings, three selectors (mbLean as BSet, mbAll and mbOnlyLock as
		/// BSetSordZ) and TEMPLATE_ID_ADHOC at the end. lnNameTranslationKey is declared before its
		/// mb partner, so pair members by suffix.
		/// </summary>
		public class WORKFLOW
		{
			public int 		MAX_SUBNODES{ get; set; }
			public string	mbId{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbObjId{ get; set; }
			public string	mbObjType{ get; set; }
			public string	mbCompletionDate{ get; set; }
			public string	mbNodes{ get; set; }
			public string	mbMatrix{ get; set; }
			public string	mbTimeLimitUserId{ get; set; }
			public string	mbTimeLimit{ get; set; }
			public string	mbStartDate{ get; set; }
			public string	mbAcl{ get; set; }
			public string	mbOwnerId{ get; set; }
			public string	mbLockId{ get; set; }
			public string	mbPrio{ get; set; }
			public string	mbDeleted{ get; set; }
			public string	mbTemplateId{ get; set; }
			public string	mbFlags{ get; set; }
			public string	mbAccess{ get; set; }
			public string	mbVersion{ get; set; }
			public string	mbGuid{ get; set; }
			public int 		lnGuid{ get; set; }
			public string	mbTStamp{ get; set; }
			public int 		lnTStamp{ get; set; }
			public string	mbProcessOnServerId{ get; set; }
			public int 		lnProcessOnServerId{ get; set; }
			public string	mbTimeLimitEscalations{ get; set; }
			public string	mbObjName{ get; set; }
			public string	mbNodesOverview{ get; set; }
			public string	mbTStampSync{ get; set; }
			public int 		lnNameTranslationKey{ get; set; }
			public string	mbNameTranslationKey{ get; set; }
			public string	mbSubWorkflows{ get; set; }
			public string	mbCallNodeId{ get; set; }
			public string	mbActiveAcl{ get; set; }
			public string	mbPackageName{ get; set; }
			/// <summary>
			/// A prefix string. Testing a name with StartsWith needs it non-null, since
			/// string.StartsWith(null) throws ArgumentNullException.
			/// </summary>
			public string	ADHOC_WF_FINISH_SCRIPT_PREFIX{ get; set; }
			public string	mbAllMembers{ get; set; }
			public string	mbLeanMembers{ get; set; }
			public BSet 	mbLean{ get; set; }
			public BSetSordZ mbAll{ get; set; }
			public BSetSordZ mbOnlyLock{ get; set; }
			public string	mbAclItems{ get; set; }
			public string	mbActiveAclItems{ get; set; }
			public string	mbCompletionDateIso{ get; set; }
			public string	mbOwnerName{ get; set; }
			public string	mbStartDateIso{ get; set; }
			public string	mbTemplateName{ get; set; }
			public string	mbTimeLimitIso{ get; set; }
			public string	mbTimeLimitUserName{ get; set; }
			public string	mbType{ get; set; }
			public int 		TEMPLATE_ID_ADHOC{ get; set; }
		}
		
		/// <summary>
		/// Two format ints; if both are missing they read 0 and compare equal.
		/// </summary>
		public class WORKFLOWEXPORTOPTIONS
		{
			public int 		FORMAT_JSON{ get; set; }
			public int 		FORMAT_PLAIN_TABLE{ get; set; }
		}
		
		/// <summary>
		/// Member strings with ln partners, the mbAll selector, then FLAG_, TYPE_ and USERID_ ints
		/// and one string. lnLabelTranslationKey is declared well before mbLabelTranslationKey, so
		/// pair members by suffix, not by position.
		/// </summary>
		public class WORKFLOWNODE
		{
			public string	mbId{ get; set; }
			public string	mbType{ get; set; }
			public string	mbEnterDate{ get; set; }
			public string	mbExitDate{ get; set; }
			public string	mbInUseDate{ get; set; }
			public string	mbName{ get; set; }
			public int 		lnName{ get; set; }
			public string	mbUserId{ get; set; }
			public string	mbNbOfDonesToExit{ get; set; }
			public string	mbTimeLimit{ get; set; }
			public string	mbComment{ get; set; }
			public int 		lnComment{ get; set; }
			public string	mbPosX{ get; set; }
			public string	mbPosY{ get; set; }
			public string	mbLockId{ get; set; }
			public string	mbOnEnter{ get; set; }
			public int 		lnOnEnter{ get; set; }
			public string	mbOnExit{ get; set; }
			public int 		lnOnExit{ get; set; }
			public string	mbFlags{ get; set; }
			public string	mbIsNext{ get; set; }
			public string	mbYesNoCondition{ get; set; }
			public int 		lnYesNoCondition{ get; set; }
			public string	mbCondition{ get; set; }
			public int 		lnCondition{ get; set; }
			public string	mbResult{ get; set; }
			public string	mbUserTerminate{ get; set; }
			public string	mbTag{ get; set; }
			public string	mbDesignDepartment{ get; set; }
			public string	mbMoveCyclePosX{ get; set; }
			public string	mbDepartment2{ get; set; }
			public string	mbDelayDays{ get; set; }
			public string	mbDelayDate{ get; set; }
			public string	mbUserDelayDate{ get; set; }
			public string	mbProcessOnServerId{ get; set; }
			public int 		lnProcessOnServerId{ get; set; }
			public string	mbTimeLimitEscalations{ get; set; }
			public string	mbObjKeyNames{ get; set; }
			public string	mbScriptNames{ get; set; }
			public string	mbIconId{ get; set; }
			public string	mbFormSpec{ get; set; }
			public int 		lnFormSpec{ get; set; }
			public string	mbNameTranslationKey{ get; set; }
			public int 		lnNameTranslationKey{ get; set; }
			public string	mbCommentTranslationKey{ get; set; }
			public int 		lnCommentTranslationKey{ get; set; }
			public string	mbLabel{ get; set; }
			public int 		lnLabel{ get; set; }
			public int 		lnLabelTranslationKey{ get; set; }
			public string	mbProperties{ get; set; }
			public int 		lnProperties{ get; set; }
			public string	mbDepartmentGroup{ get; set; }
			public string	mbSubFlowId{ get; set; }
			public string	mbRetVal{ get; set; }
			public string	mbSubTemplateName{ get; set; }
			public string	mbSubTemplateId{ get; set; }
			public string	mbLabelTranslationKey{ get; set; }
			public string	mbReturnValue{ get; set; }
			public string	mbPrio{ get; set; }
			public string	mbEnterDateIso{ get; set; }
			public string	mbExitDateIso{ get; set; }
			public string	mbInUseDateIso{ get; set; }
			public string	mbTimeLimitIso{ get; set; }
			public string	mbUserName{ get; set; }
			public string	mbDelayDateIso{ get; set; }
			public string	mbUserDelayDateIso{ get; set; }
			public string	mbAllMembers{ get; set; }
			public BSetSordZ mbAll{ get; set; }
			/// <summary>
			/// Node flag ints stored as received; the class never combines them.
			/// </summary>
			public int 		FLAG_ONE_SUCCESSOR{ get; set; }
			public int 		FLAG_ROOT_ADHOC{ get; set; }
			public int 		FLAG_NOT_VALID{ get; set; }
			public int 		FLAG_TERMINATE_USER{ get; set; }
			public int 		FLAG_RESET_CHILDREN{ get; set; }
			public int 		FLAG_CYCLE_END{ get; set; }
			public int 		FLAG_CYCLE_X{ get; set; }
			public int 		FLAG_COPY_CHILDREN{ get; set; }
			public int 		FLAG_WORKINGDAYS{ get; set; }
			public int 		FLAG_RESETADHOCNODE{ get; set; }
			public int 		FLAG_HIDDEN{ get; set; }
			public int 		FLAG_DO_NOT_START_MANUALLY{ get; set; }
			public int 		FLAG_DELEGATED{ get; set; }
			/// <summary>
			/// Node type ints. A type read elsewhere can only be matched against these once they
			/// are set; before that every one equals 0.
			/// </summary>
			public int 		TYPE_NOTHING{ get; set; }
			public int 		TYPE_BEGINNODE{ get; set; }
			public int 		TYPE_PERSONNODE{ get; set; }
			public int 		TYPE_SPLITNODE{ get; set; }
			public int 		TYPE_IFNODE{ get; set; }
			public int 		TYPE_COLLECTNODE{ get; set; }
			public int 		TYPE_ENDNODE{ get; set; }
			public int 		TYPE_CYCLE{ get; set; }
			public int 		TYPE_SET_SERVER_ID{ get; set; }
			public int 		TYPE_CALL_SUB_WORKFLOW{ get; set; }
			/// <summary>
			/// Three special user-id ints that read 0 when missing.
			/// </summary>
			public int 		USERID_OWNER{ get; set; }
			public int 		USERID_IGNORE{ get; set; }
			public int 		USERID_SUPERIOR{ get; set; }
			public string	DEACTIVATE_ALL_PREDS{ get; set; }
		}
		
		/// <summary>
		/// Four ints; missing ones read 0 and compare equal.
		/// </summary>
		public class WORKFLOWNODEASSOCTYPE
		{
			public int 		ALWAYS{ get; set; }
			public int 		IF_FALSE{ get; set; }
			public int 		IF_TRUE{ get; set; }
			public int 		IF_OVERTIME{ get; set; }
		}
		
		/// <summary>
		/// mbSucc_0 to mbSucc_19 are twenty separate strings, not an array, so reading them all
		/// takes twenty accesses or reflection.
		/// </summary>
		public class WORKFLOWNODEHISTORY
		{
			public string	mbHistGuid{ get; set; }
			public int 		lnHistGuid{ get; set; }
			public string	mbFlowGuid{ get; set; }
			public int 		lnFlowGuid{ get; set; }
			public string	mbNodeId{ get; set; }
			public string	mbActivate{ get; set; }
			public string	mbTerminate{ get; set; }
			public string	mbUserId{ get; set; }
			public string	mbUserName{ get; set; }
			public int 		lnUserName{ get; set; }
			public string	mbSucc_0{ get; set; }
			public string	mbSucc_1{ get; set; }
			public string	mbSucc_2{ get; set; }
			public string	mbSucc_3{ get; set; }
			public string	mbSucc_4{ get; set; }
			public string	mbSucc_5{ get; set; }
			public string	mbSucc_6{ get; set; }
			public string	mbSucc_7{ get; set; }
			public string	mbSucc_8{ get; set; }
			public string	mbSucc_9{ get; set; }
			public string	mbSucc_10{ get; set; }
			public string	mbSucc_11{ get; set; }
			public string	mbSucc_12{ get; set; }
			public string	mbSucc_13{ get; set; }
			public string	mbSucc_14{ get; set; }
			public string	mbSucc_15{ get; set; }
			public string	mbSucc_16{ get; set; }
			public string	mbSucc_17{ get; set; }
			public string	mbSucc_18{ get; set; }
			public string	mbSucc_19{ get; set; }
			public string	mbAllMembers{ get; set; }
		}
		
		/// <summary>
		/// Three bset strings and three objects; ACTIVE and FINISHED are BSet, while TEMPLATE uses
		/// its own class.
		/// </summary>
		public class WORKFLOWTYPE
		{
			public string	bsetACTIVE{ get; set; }
			public string	bsetFINISHED{ get; set; }
			public string	bsetTEMPLATE{ get; set; }
			public BSet 	ACTIVE{ get; set; }
			public BSet 	FINISHED{ get; set; }
			public TEMPLATE TEMPLATE{ get; set; }
		}
		
		/// <summary>
		/// Two ints with the same names as two of DOCVERSION's ln members, held in a separate class
		/// and filled from a separate key.
		/// </summary>
		public class WORKFLOWVERSION
		{
			public int 		lnComment{ get; set; }
			public int 		lnVersion{ get; set; }
		}
	}
}
