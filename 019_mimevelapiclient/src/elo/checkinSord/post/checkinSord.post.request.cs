/*
 * Body for checkinSord: the sord plus two bit-set selectors, with no defaults set.
 */
using static mimevel.apiclient.elo.getConstants.post.Response;
using mimevel.apiclient.elo.models;

namespace mimevel.apiclient.elo.checkinSord.post
{
	internal class Request
	{
		public Sord      sord     { get; set; }

		public BSetSordZ sordZ    { get; set; }

		public BSet unlockZ { get; set; }
	}
}
