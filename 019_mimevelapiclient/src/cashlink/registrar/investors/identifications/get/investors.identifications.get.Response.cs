/*
 * List of Identification records that can be deserialized directly from a JSON array.
 */
using System.Collections.Generic;
using mimevel.common;

namespace mimevel.apiclient.cashlink.registrar.investors.identifications.get
{
    public class Response : List<models.Identification>
    {
    }
}
