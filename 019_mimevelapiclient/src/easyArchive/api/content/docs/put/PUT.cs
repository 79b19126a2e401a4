/*
 * Request and response types for PUT on a document, which add nothing to the docs POST types they
 * derive from.
 */
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using mimevel.apiclient.easyArchive.models;

namespace mimevel.apiclient.easyArchive.api.content.docs.put
{
    public class Request : mimevel.apiclient.easyArchive.api.content.docs.post.Request
    {
    }

    public class Response : mimevel.apiclient.easyArchive.api.content.docs.post.Response
    {
    }
}
