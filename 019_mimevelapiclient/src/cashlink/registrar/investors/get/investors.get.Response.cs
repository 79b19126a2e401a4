/*
 * Investor read response that has exactly the fields of models.Investor.
 */
using mimevel.common;

namespace mimevel.apiclient.cashlink.registrar.investors.get
{
    public class Response : models.Investor
    {
    }
}
