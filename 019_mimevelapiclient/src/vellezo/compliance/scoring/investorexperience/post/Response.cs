/*
 * Scoring reply holding one integer score; a missing key leaves zero.
 */
namespace mimevel.apiclient.vellezo.compliance.scoring.investorexperience.post
{
    public class Response
    {
        public int score { get; set; }
    }
}
