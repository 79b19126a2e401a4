/*
 * One external sign-in provider and the user's id there, as listed in a user record.
 */
namespace mimevel.apiclient.gitlab.user;

public class SignInIdentity
{
    //* "identities": [
    //*   {
    //*     "provider": "github",
    //*     "extern_uid": "2435223452345"
    //*   },

    public string provider { get; set; }
    public string extern_uid { get; set; }

} // SignInIdentity
