/*
 * Returns the shared case Result array, each with match strength and categories.
 */
using mimevel.apiclient.worldcheckone.@case;

namespace mimevel.apiclient.worldcheckone.@case.post;

public class Response
{
    public Result[] results { get; set; }
}
