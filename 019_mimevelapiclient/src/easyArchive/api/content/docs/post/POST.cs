/*
 * Request and response shapes for creating a document, reused through inheritance by the PUT,
 * PATCH and GET document types. The request names the store, the field values and the attachments.
 * The response extends Item with schema, version, creation user and date, and a status block.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using mimevel.apiclient.easyArchive.models;

namespace mimevel.apiclient.easyArchive.api.content.docs.post
{
    public class Request
    {
        #region properties

        public string store { get; set; }

        public Dictionary<string, object> fields { get; set; }

        public List<Attachment> attachments { get; set; }

        #endregion
    }

    public class Response : Item
    {
        #region properties

        public string schema { get; set; }

        public string version { get; set; }

        public string createUsername { get; set; }

        public DateTime createDate { get; set; }

        public models.Response _response { get; set; }

        #endregion
    }
}
