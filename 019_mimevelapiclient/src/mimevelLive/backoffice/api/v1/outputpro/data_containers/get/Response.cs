/*
 * Data holders for the data container GET reply: a list of container summaries, and a subtype that
 * adds the container's contents as a node tree.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.data_containers.@get
{
    public class Response
    {
        public List<DataContainer> dataContainers { get; set; }
    }

    public class DataContainer
    {
        public string id { get; set; }
        public string queryId { get; set; }
        public string description { get; set; }
        public DateTime created { get; set; }
        public string createdBy { get; set; }
        public int size { get; set; }
    }

    public class DataContainerInfoResponse : DataContainer
    {
        public DataContainerInfoResponse() { }

        public List<DataTreeNodeResponse> DataContainers { get; set; }
    }

    public class DataTreeNodeResponse
    {
        public DataTreeNodeResponse() { }

        public Dictionary<string, Object> Data { get; set; }
        /// <summary>
        /// Data holds a node's own values, and Details maps each detail name to child nodes of the
        /// same type, so the tree can nest to any depth.
        /// </summary>
        public Dictionary<string, List<DataTreeNodeResponse>> Details { get; set; }
    }
}
