/*
 * Scoring request carrying name-value CustomField entries under investorexperience.
 */
using mimevel.apiclient.vellezo.model;

namespace mimevel.apiclient.vellezo.compliance.scoring.investorexperience.post
{
    public class Request
    {
        public mimevel.apiclient.vellezo.model.CustomField[] investorexperience { get; set; }
    }
}
