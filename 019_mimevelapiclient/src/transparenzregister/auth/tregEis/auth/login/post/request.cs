/*
 * Login body with email and password; password is declared nullable inside an enabled nullable
 * context.
 */
namespace mimevel.apiclient.transparenzregister.auth.tregEis.auth.login.post
{
    public class Request
    {
        #region Properties

        public string email { get; set; }
#nullable enable
        public string? password { get; set; }
#nullable disable
        #endregion
    }
}
