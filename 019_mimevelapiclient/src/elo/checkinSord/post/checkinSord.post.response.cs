/*
 * Reply to checkinSord, holding one int result.
 */
namespace mimevel.apiclient.elo.checkinSord.post
{
	public class Response
	{
		public int result { get; set; }
	}
}
