/*
 * Builds the body for checkinDocEnd: the sord metadata, two bit-set selectors (sordZ, unlockZ) and
 * a document object. The document starts with one Doc at version "1.0", marked as the work
 * version, whose file stream id defaults to "files[0]".
 */
using static mimevel.apiclient.elo.getConstants.post.Response;
using mimevel.apiclient.elo.models;
using System.Collections.Generic;

namespace mimevel.apiclient.elo.checkinDocEnd.post
{
	internal class Request
	{
		public Sord           sord { get; set; }

		public BSetSordZ      sordZ { get; set; }

		public BSet           unlockZ { get; set; }

		public Document       document { get; set; } = new Document();

		internal class Document
		{
			public string      objId { get; set; }
			/// <summary>
			/// Starts with one default Doc, so callers adjust docs[0]; adding another entry would
			/// send two docs.
			/// </summary>
			public List<Doc>   docs { get; set; } = new List<Doc>() { new Doc() };
		}

		public class Doc
		{
			public int?       id { get; set; }
			public string     version { get; set; } = "1.0";
			public bool       workVersion { get; set; } = true;
			public FileData   fileData { get; set; } = new FileData();
			public string     comment { get; set; }
			public string     contentType { get; set; }
			public string     ext { get; set; }
		}

		public class FileData
		{
			public FileStream stream { get; set; } = new FileStream();
		}

		public class FileStream
		{
			public string streamId { get; set; }  = "files[0]";
		}
	}
}
