/*
 * Request body that has exactly the fields of models.BenefitingPerson.
 */
namespace mimevel.apiclient.cashlink.registrar.investors.benefitingpersons.post
{
    public class Request : models.BenefitingPerson
    {
    }
}
