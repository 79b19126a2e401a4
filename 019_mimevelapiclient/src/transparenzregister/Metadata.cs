/*
 * Data holder for one entry of a view-request status response's metadata array; validFrom and
 * validTo may be null.
 */
using System;

namespace mimevel.apiclient.transparenzregister
{
	public class MetaData
	{
		public long documentId { get; set; }
		public string file { get; set; }
		public DateTime? validFrom { get; set; }
		public DateTime? validTo { get; set; }
		public bool isCorrected { get; set; }
	}
}
