/*
 * One fix entry in a FixCode result, tied to a line number, with a comment and a link.
 */
namespace mimevel.apiclient.mimevelLlm.models;

public class Fix
{
    public int line { get; set; }

    public string? comment { get; set; }

    public string? link { get; set; }
}
