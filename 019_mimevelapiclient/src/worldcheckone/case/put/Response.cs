/*
 * Same result array as the create response; it declares nothing new.
 */
namespace mimevel.apiclient.worldcheckone.@case.put;

public class Response : post.Response
{
}
