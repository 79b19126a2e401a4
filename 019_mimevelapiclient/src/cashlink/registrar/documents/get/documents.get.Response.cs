/*
 * Response type for a document read. It declares no members, so it holds no data.
 */
using mimevel.common;

namespace mimevel.apiclient.cashlink.registrar.documents.get
{
    public class Response
    {
    }
}
