/*
 * Shape of a polled search result, with the same members as the search response it derives from.
 */
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using mimevel.apiclient.easyArchive.models;

namespace mimevel.apiclient.easyArchive.api.content.results.info.@get
{
    public class Response : mimevel.apiclient.easyArchive.api.content.search.post.Response
    {
    }

}
