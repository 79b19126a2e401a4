using System;
using System.Globalization;

namespace mimevel.apiclient.ident.idnow.ident.create
{
	public class Request
	{
		/// <summary>
		/// Default DateTime if never set, so the getter then yields "0001-01-01".
		/// </summary>
		private DateTime _birthDay;
		private String _gender;
		private String _country;
		private String _nationality;

		public String birthDay
		{
			get
			{
				return this._birthDay.ToString("yyyy-MM-dd");
			}
			set
			{
				// Only the exact form yyyy-MM-dd is accepted; anything else, or null, throws,
				// including during JSON deserialization.
				this._birthDay = DateTime.ParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture);
			}
		}

		public String birthname { get; set; }
		public String birthplace { get; set; }
		public String city { get; set; }

		// IDNow only allows ISO3166 alpha-2 codes like AT so if a two letter code is given it is converted in uppercase
		public String country
		{
			get
			{
				return this._country;
			}
			set
			{
				this._country = CorrectCountryCode(value);
			}
		}

		public String custom1 { get; set; }
		public String custom2 { get; set; }
		public String custom3 { get; set; }
		public String custom4 { get; set; }
		public String custom5 { get; set; }
		public String email { get; set; }
		public String firstname { get; set; }

		// IDNow allows only "MALE", "FEMALE" or "OTHER"
		// This accessor converts various representations to the required ones
		public String gender
		{
			get
			{
				return this._gender;
			}
			set
			{
				this._gender = CorrectGender(value);
			}
		}
		public String lastname { get; set; }
		public String mobilephone { get; set; }

		// IDNow only allows ISO3166 alpha-2 codes like AT so if a two letter code is given it is converted in uppercase
		public String nationality
		{
			get
			{
				return this._nationality;
			}
			set
			{
				this._nationality = CorrectCountryCode(value);
			}
		}

		public String preferredLang { get; set; }
		public String questions { get; set; }
		public String street { get; set; }
		public String streetnumber { get; set; }
		public String title { get; set; }
		public String trackingid { get; set; }
		public String zipcode { get; set; }


		public void setBirthDay(DateTime birthDay)
		{
			this._birthDay = birthDay;
		}

		/// <summary>
		/// The parameter is never used; the stored date is returned.
		/// </summary>
		public DateTime getBirthDay(DateTime birthDay)
		{
			return this._birthDay;
		}

		private string CorrectGender(string value)
		{
			// Only the German words Herr, Frau and Divers are mapped, ignoring case. Any other
			// value, including "MALE" itself, becomes null, and null passes through unchanged.
			if (value == null)
			{
				return value;
			}
			if (value.ToLower() == "herr")
			{
				return "MALE";
			}
			else if (value.ToLower() == "frau")
			{
				return "FEMALE";
			}
			else if (value.ToLower() == "divers")
			{
				return "OTHER";
			}
			return null;
		}

		// IDNow allows only ISO3166 alpha-2 codes like AT, so if a two letter code is given it is converted in uppercase.
		private string CorrectCountryCode(string value)
		{
			// Null or empty turns into null, so the field can be left out.
			if (string.IsNullOrEmpty(value))
			{
				return null;
			}
			value = value.ToUpper();
			if (value.Length != 2)
			{
				// Lowercase input has already been upper-cased, so this rejects only codes whose
				// length is wrong, e.g. "AUT".
				throw new ArgumentException("A country Code must have a length of 2 characters and must be uppercase.");
			}
			return value;
		}
	}
}
