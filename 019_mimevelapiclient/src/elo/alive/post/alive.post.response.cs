/*
 * Reply to the alive call, holding only an exception string.
 */
namespace mimevel.apiclient.elo.alive.post
{
	public class Response
	{
		public string exception { get; set; }
	}
}
