/*
 * Result of a raw file upload. Its uploadId is what a later document request puts into an
 * Attachment to link the uploaded bytes.
 */
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using mimevel.apiclient.easyArchive.models;

namespace mimevel.apiclient.easyArchive.api.content.files.upload.post
{
    public class Response
    {
        public int length { get; set; }

        public string uploadId { get; set; }

        public string md5 { get; set; }

        public string contentType { get; set; }
    }

}
