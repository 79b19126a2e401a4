/*
 * Describes one branch with its flags, web URL and the head commit.
 */
namespace mimevel.apiclient.gitlab.branch.get;

public class Response
{
    public string name { get; set; }
    public bool merged { get; set; }
    /// <summary>
    /// The @ prefix lets the keywords protected and default be used as property names.
    /// </summary>
    public bool @protected { get; set; }
    public bool @default { get; set; }
    public bool developers_can_push { get; set; }
    public bool developers_can_merge { get; set; }
    public bool can_push { get; set; }
    public string web_url { get; set; }
    public mimevel.apiclient.gitlab.commit.get.Response commit { get; set; }
}
