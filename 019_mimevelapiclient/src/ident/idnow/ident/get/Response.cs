/*
 * Shape of the reply that GetIdent deserializes. One Response holds the process, custom, contact,
 * user, document and attachment sections as nested classes. Most person and document fields are
 * ResultValue pairs, each carrying a status next to its value. Process details and attachment
 * entries are plain strings.
 */
using mimevel.apiclient.ident.postident.models;

namespace mimevel.apiclient.ident.idnow.ident.get
{
	public class Response
	{
		public IdentificationProcess identificationprocess { get; set; }
		/// <summary>
		/// CustomData is the one section type not declared in this file.
		/// </summary>
		public CustomData customdata { get; set; }
		public ContactData contactdata { get; set; }
		public UserData userdata { get; set; }
		public IdentficationData identificationdocument { get; set; }
		public Attachments attachments { get; set; }

	}

	public class IdentificationProcess
	{
		public string result { get; set; }
		public string agentname { get; set; }
		public string identificationtime { get; set; }
		public string type { get; set; }
		public string transactionnumber { get; set; }
		public string companyid { get; set; }
		public string id { get; set; }

		public string filename { get; set; }
		public string href { get; set; }
		public string reason { get; set; }
		/// <summary>
		/// These booleans read as false when the reply omits them.
		/// </summary>
		public bool identchanges { get; set; }
		public bool reviewchanges { get; set; }
		public string previousresult { get; set; }
	}

	public class ContactData
	{
		public string email { get; set; }
		public string mobilephone { get; set; }
	}

	public class UserData
	{
		public ResultValue birthday { get; set; }
		public ResultValue birthname { get; set; }
		public ResultValue birthplace { get; set; }
		public ResultValue firstname { get; set; }
		public ResultValue gender { get; set; }

		public ResultValue lastname { get; set; }
		public ResultValue nationality { get; set; }
		public ResultValue identlanguage { get; set; }
		public ResultValue title { get; set; }
		/// <summary>
		/// The address is nested under the user data and has its own ResultValue fields.
		/// </summary>
		public Address address { get; set; }
	}

	public class Address
	{
		public ResultValue streetnumber { get; set; }
		public ResultValue street { get; set; }
		public ResultValue country { get; set; }
		public ResultValue city { get; set; }
		public ResultValue zipcode { get; set; }
	}

	public class IdentficationData
	{
		public ResultValue country { get; set; }
		public ResultValue number { get; set; }
		public ResultValue issuedby { get; set; }
		public ResultValue dateissued { get; set; }
		public ResultValue type { get; set; }
		public ResultValue validuntil { get; set; }

		/// <summary>
		/// Stays null when the reply has no driver licence list.
		/// </summary>
		public DriverLicenceType[] driverlicenses { get; set; }
	}

	/// <summary>
	/// Each attachment is kept as a plain string.
	/// </summary>
	public class Attachments
	{
		public string pdf { get; set; }
		public string xml { get; set; }
		public string videolog { get; set; }
		public string idbackside { get; set; }
		public string idfrontside { get; set; }
		public string security1 { get; set; }
		public string userface { get; set; }
		public string security2 { get; set; }
		public string security_covered { get; set; }
		public string security3 { get; set; }
	}

	/// <summary>
	/// Lets a caller see a field's status as well as its value, for example firstname.status next
	/// to firstname.value.
	/// </summary>
	public class ResultValue
	{
		public string status { get; set; }
		public string value { get; set; }
	}

	public class DriverLicenceType
	{
		public string type { get; set; }
	}
}
