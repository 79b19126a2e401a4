/*
 * Response type for reading a document; it has the same members as the docs POST response it
 * derives from.
 */
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using mimevel.apiclient.easyArchive.models;

namespace mimevel.apiclient.easyArchive.api.content.docs.get
{
    public class Response : mimevel.apiclient.easyArchive.api.content.docs.post.Response
    {
    }
}
