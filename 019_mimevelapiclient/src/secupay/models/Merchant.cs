/*
 * Adds nothing to ResponseObject, leaving only object, id and timestamps.
 */
namespace mimevel.apiclient.secupay.models;
public class Merchant : ResponseObject
{
}
