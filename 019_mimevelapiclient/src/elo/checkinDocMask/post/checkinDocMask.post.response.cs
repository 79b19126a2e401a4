/*
 * Reply to checkinDocMask, holding an int result and an exception string.
 */
namespace mimevel.apiclient.elo.checkinDocMask.post
{
	public class Response
	{
		public int result { get; set; }
		public string exception { get; set; }
	}
}
