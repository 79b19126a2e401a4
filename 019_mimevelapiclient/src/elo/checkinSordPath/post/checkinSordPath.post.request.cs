/*
 * Body for checkinSordPath: a parent id, the simple sords to place beneath it, and a field
 * selector.
 */
using static mimevel.apiclient.elo.getConstants.post.Response;
using mimevel.apiclient.elo.models;
using System.Collections.Generic;

namespace mimevel.apiclient.elo.checkinSordPath.post
{
	internal class Request
	{
		public int                    parentId { get; set; }
		public List<SimpleSord>       sords    { get; set; }
		public BSetSordZ              sordZ    { get; set; }
	}
}
