/*
 * Identification creation body that shares every field of models.Identification.
 */
namespace mimevel.apiclient.cashlink.registrar.investors.identifications.post
{
    public class Request : models.Identification
    {
    }
}
