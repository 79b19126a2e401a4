/*
 * Body that CreateUser sends to create a user. Nullable value fields keep an unset option distinct
 * from an explicit false or zero, while reset_password is a plain bool and so always carries a
 * value.
 */
namespace mimevel.apiclient.gitlab.user.post;

public class Request
{
    //* "identities": [
    //*  {
    //*    "provider": "github",
    //*    "extern_uid": "2435223452345"
    //*  }

    public bool? admin { get; set; }
    public string bio { get; set; }
    public bool? can_create_group { get; set; }
    public int? color_scheme_id { get; set; }
    public string email { get; set; }
    /// <summary>
    /// Together with provider, links the new user to an external sign-in, as in the identities
    /// example above.
    /// </summary>
    public string etern_uid { get; set; }
    public bool? external { get; set; }
    public string name { get; set; }
    public string note { get; set; }
    public string organization { get; set; }
    public string password { get; set; }
    public int? projects_limit { get; set; }
    public string provider { get; set; }
    public bool reset_password { get; set; }
    public int? shared_runners_minutes_limit { get; set; }
    public bool? skip_confirmation { get; set; }
    public string skype { get; set; }
    public string theme_id { get; set; }
    public string twitter { get; set; }
    public string username { get; set; }
    public bool? view_diffs_file_by_file { get; set; }
    public string website_url { get; set; }

} // Request
