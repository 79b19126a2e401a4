namespace mimevel.apiclient.unzer.payment.charge.post
{
    /// <summary>
    /// A direct charge takes the same body as an authorization.
    /// </summary>
    public class Request : authorize.post.Request
    {
    }
}
