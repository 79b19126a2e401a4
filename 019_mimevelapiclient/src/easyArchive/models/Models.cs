/*
 * Shared JSON shapes used across the content API types: attachments, documents as Item, hypermedia
 * links, and the status block carried in _response. Item is both the base of the document
 * responses and the element type of search results. Condition and Links derive from Dictionary, so
 * Json.NET writes and reads their entries as keys of a JSON object.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using mimevel.apiclient.easyArchive;

namespace mimevel.apiclient.easyArchive.models
{
    public class Attachment
    {
        public string id { get; set; }

        /// <summary>
        /// Set when sending an attachment, to point at an earlier upload; id identifies the
        /// attachment once the document holds it.
        /// </summary>
        public string uploadId { get; set; }

        public string category { get; set; }

        public string name { get; set; }

        public Dictionary<string, string> fields { get; set; }

        public int length { get; set; }

        public string reference { get; set; }

        public string contentType { get; set; }
    }

    /// <summary>
    /// Search conditions, with each entry pairing a field name and the value to match. For example
    /// mimevelIdFieldName maps to the ID being searched.
    /// </summary>
    public class Condition : Dictionary<string, object>
    {
    }

    public class Item
    {
        public Links _links { get; set; }

        public string id { get; set; }

        public Dictionary<string, object> fields { get; set; }

        public Dictionary<string, string> types { get; set; }

        public List<Attachment> attachments { get; set; }
    }

    public class Link
    {
        public string rel { get; set; }

        public string href { get; set; }

    }

    public class Links : Dictionary<string, Link>
    {
    }

    public class Response
    {
        public int code { get; set; }

        public string message { get; set; }

        public List<string> warnings { get; set; }
    }
}
