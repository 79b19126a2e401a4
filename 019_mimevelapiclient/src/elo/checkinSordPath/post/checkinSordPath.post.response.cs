/*
 * Reply to checkinSordPath, holding the result as a list of ints.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.elo.checkinSordPath.post
{
	public class Response
	{
		public List<int> result { get; set; }
	}
}
