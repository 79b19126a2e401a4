/*
 * Groups four URL strings: iframe, success, failure and push.
 */
namespace mimevel.apiclient.secupay.models;
public class RedirectUrl
{
    public string iframe_url { get; set; }
    public string url_success { get; set; }
    public string url_failure { get; set; }
    public string url_push { get; set; }
}
