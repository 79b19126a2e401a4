/*
 * List of BenefitingPerson entries that can be deserialized directly from a JSON array.
 */
using System.Collections.Generic;
using mimevel.common;

namespace mimevel.apiclient.cashlink.registrar.investors.benefitingpersons.get
{
    public class Response : List<models.BenefitingPerson>
    {
    }
}
