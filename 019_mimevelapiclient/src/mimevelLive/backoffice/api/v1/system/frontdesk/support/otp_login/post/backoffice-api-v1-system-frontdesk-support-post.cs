/*
 * Request and response shapes for the frontdesk support OTP login POST.
 */
namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.system.frontdesk.support.otp_login.post;

public class Request
{
    public string? WebLoginId { get; set; }
}

public class Response
{
    public string? Token { get; set; }
}
