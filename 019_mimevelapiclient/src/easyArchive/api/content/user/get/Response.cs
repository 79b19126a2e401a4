/*
 * Shape of the current-user response that GetUser deserializes: links, name, native reference,
 * instance, session id and language.
 */
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using mimevel.apiclient.easyArchive.models;

namespace mimevel.apiclient.easyArchive.api.content.user.@get
{

    public class Response
    {
        public Links _links { get; set; }

        public string name { get; set; }

        public string nativeReference { get; set; }

        public string instance { get; set; }

        public string sessionId { get; set; }

        public string language { get; set; }
    }

}
