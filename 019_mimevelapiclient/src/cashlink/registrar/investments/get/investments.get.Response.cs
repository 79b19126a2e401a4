/*
 * Investment read response whose shape is exactly models.Investment.
 */
using mimevel.common;

namespace mimevel.apiclient.cashlink.registrar.investments.get
{
    public class Response : models.Investment
    {
    }
}
