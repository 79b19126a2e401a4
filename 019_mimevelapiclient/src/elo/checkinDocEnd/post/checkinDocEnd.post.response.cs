/*
 * Maps the checkinDocEnd reply: result carries the object id and the list of stored document
 * versions with their metadata. Dates, time stamps and size stay as strings and are not parsed
 * here.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.elo.checkinDocEnd.post
{
	public class Response
	{
		public Result result { get; set; }

		public class Doc
		{
			public string accessDateIso { get; set; }
			public string comment { get; set; }
			public string createDateIso { get; set; }
			public bool deleted { get; set; }
			public string ext { get; set; }
			public string contentType { get; set; }
			public string guid { get; set; }
			/// <summary>
			/// id, ownerId, pathId and the other ints cannot be null, so a value the reply leaves
			/// out reads as 0.
			/// </summary>
			public int id { get; set; }
			public string md5 { get; set; }
			public bool milestone { get; set; }
			public int ownerId { get; set; }
			public string ownerName { get; set; }
			public int pathId { get; set; }
			public int pathId2 { get; set; }
			public string physPath { get; set; }
			public string previewUrl { get; set; }
			public string size { get; set; }
			public string tStamp { get; set; }
			public string updateDateIso { get; set; }
			public string url { get; set; }
			public string version { get; set; }
			public bool workVersion { get; set; }
			public int encryptionSet { get; set; }
			public int nbOfValidSignatures { get; set; }
			public string tStampSync { get; set; }
		}

		public class Result
		{
			public List<Doc> docs { get; set; }
			public string objId { get; set; }
		}

	}
}
