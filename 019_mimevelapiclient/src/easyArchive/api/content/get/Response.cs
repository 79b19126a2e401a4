/*
 * Shape of the API root response, carrying links, the API version and the available systems;
 * TestConnection only needs the call to succeed.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using mimevel.apiclient.easyArchive.models;

namespace mimevel.apiclient.easyArchive.api.content.@get
{
    public class Response
    {
        #region properties

        public Links _links { get; set; }

        public string apiVersion { get; set; }

        public List<string> availableSystems { get; set; }

        #endregion
    }
}
