/// <summary>
/// Holds one webhook's id, type and target URL as plain settable strings, the shape that the
/// webhook configurator interface returns from its list, get, register and update calls. No value
/// is checked; the two-argument constructor leaves Id null, and the empty constructor leaves all
/// three null.
/// </summary>
public class clWebhookInformation
{
    private string _Id;
    private string _WebhookType;
    private string _WebhookUrl;


    public clWebhookInformation()
    {

    }

    public clWebhookInformation(string strWebhookType, string strWebhookUrl)
    {
        WebhookType = strWebhookType;
        WebhookUrl = strWebhookUrl;
    }

    public clWebhookInformation(string strId, string strWebhookType, string strWebhookUrl)
    {
        Id = strId;
        WebhookType = strWebhookType;
        WebhookUrl = strWebhookUrl;
    }

    /// <summary>
    /// Webhook ID Number
    /// </summary>

    public string Id
    {
        get { return _Id; }
        set
        {
            _Id = value;

        }
    }


    public string WebhookType
    {
        get { return _WebhookType; }
        set
        {
            _WebhookType = value;

        }
    }

    public string WebhookUrl
    {
        get { return _WebhookUrl; }
        set
        {
            _WebhookUrl = value;

        }
    }

}
