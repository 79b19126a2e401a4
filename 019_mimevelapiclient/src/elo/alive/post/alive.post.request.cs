/*
 * Empty request body for the alive call; it carries no fields.
 */
namespace mimevel.apiclient.elo.alive.post
{
	internal class Request
	{

	}
}
