/*
 * Abstract base that carries only an integer count for list results.
 */
namespace mimevel.apiclient.secupay.list.get;
public abstract class Response
{
    public int count { get; set; }
}
