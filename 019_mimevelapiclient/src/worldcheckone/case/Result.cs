/*
 * One result entry: submitted term, match strength, reference id and category list.
 */
namespace mimevel.apiclient.worldcheckone.@case;

public class Result
{
    public string matchStrength { get; set; }
    public string submittedTerm { get; set; }
    public string referenceId { get; set; }
    public string[] categories { get; set; }
}
