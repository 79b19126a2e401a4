/*
 * Investor creation body that reuses every field of models.Investor.
 */
using Newtonsoft.Json.Linq;
using mimevel.common;

namespace mimevel.apiclient.cashlink.registrar.investors.post
{
    public class Request : models.Investor
    {
    }
}
