/*
 * Inherits the identification alive response, so status is its only member.
 */
namespace mimevel.apiclient.ident.postident.signing.alive.get {
    public class Response : mimevel.apiclient.ident.postident.alive.get.Response {
    }
}
