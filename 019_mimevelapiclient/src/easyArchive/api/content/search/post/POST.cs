/*
 * Request and response shapes for a document search. The request selects stores, returned columns
 * and field conditions. The response carries a resultId and a completed flag, which callers poll
 * on, plus the matching items.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using mimevel.apiclient.easyArchive.models;

namespace mimevel.apiclient.easyArchive.api.content.search.post
{
    public class Request
    {
        public List<string> columns { get; set; }

        public string fulltext { get; set; }

        /// <summary>
        /// Starts as an empty list, so callers can Add a store without creating the list first.
        /// </summary>
        public List<string> stores { get; set; } = new List<string>();

        public Condition conditions { get; set; }

        public string eql { get; set; }
    }

    public class Response
    {
        public string resultId { get; set; }

        public Boolean completed { get; set; }

        public int page { get; set; }

        public int? pageCount { get; set; }

        public models.Links _links { get; set; }

        public List<models.Item> items { get; set; }

        public models.Response _response { get; set; }
    }
}
