/*
 * Holds the request and answer bodies of the eBrief REST client, which Newtonsoft.Json writes and
 * reads. No property carries a name attribute, so each JSON key is the property name as written.
 * In the tests, a RequestProcessInfo whose Attributes hold SilentConfirm=false goes out as
 * {"Attributes":{"SilentConfirm":false}}. An answer such as {"Result":{"Jobs":[{"Id":42}]}} comes
 * back as a ResponseInfo<ResultInfo> with one job.
 */
using System;
using System.Collections.Generic;

namespace elreMex.eBrief.Api
{
    /// <summary>
    /// The envelope of every answer: the result and the service's result code.
    /// </summary>
    public class ResponseInfo<T>
    {
        /// <summary>
        /// Result stays at its default (null for classes) when the answer lacks it, and SendAsync
        /// hands back an empty ResponseInfo for an empty body, so callers check Result before
        /// reading its lists.
        /// </summary>
        public T Result { get; set; }
        public CoreResultCodes ResultCode { get; set; }
        public string Message { get; set; }
    }

    /// <summary>
    /// The lists an answer carries; each call fills the one that it is about.
    /// </summary>
    public class ResultInfo
    {
        /// <summary>
        /// Lists the answer does not name stay null, not empty: the test answer with only "Jobs"
        /// leaves Documents and Events null.
        /// </summary>
        public ICollection<JobDetailsInfo> Jobs { get; set; }
        public ICollection<DocumentDetailsInfo> Documents { get; set; }
        public ICollection<DocEvent> Events { get; set; }
    }

    public class JobDetailsInfo
    {
        public long Id { get; set; }
        public string JobStatus { get; set; }
        public ICollection<DocumentDetailsInfo> Documents { get; set; }
        public ICollection<JobFileInfo> JobFiles { get; set; }
    }

    public class JobFileInfo
    {
        public long Id { get; set; }
    }

    public class DocumentDetailsInfo
    {
        public long Id { get; set; }
        public string DocumentFileName { get; set; }
        public string DocumentStatus { get; set; }
        public string DocumentErrorCode { get; set; }
        public string LastEvent { get; set; }
        /// <summary>
        /// Nullable, so a missing or null timestamp still deserializes; EventTime below is a plain
        /// DateTime and has no such room.
        /// </summary>
        public DateTime? TimestampLastEvent { get; set; }
        public int NumberPagesPhysical { get; set; }
        public string ShipmentNumber { get; set; }
        /// <summary>
        /// Decimal keeps the JSON price digits exactly, with no binary rounding.
        /// </summary>
        public decimal PriceBrutto { get; set; }
        public ICollection<ArticleInfo> Articles { get; set; }
    }

    public class ArticleInfo
    {
        public string Type { get; set; }
        public decimal PriceNetto { get; set; }
    }

    public class DocEvent
    {
        public string EventCode { get; set; }
        public DateTime EventTime { get; set; }
    }

    /// <summary>
    /// FileContent is the file in Base64.
    /// </summary>
    public class FileResponseInfo : FileRequestInfo
    {
    }

    public class FileRequestInfo
    {
        /// <summary>
        /// FileResponseInfo inherits these two properties, so the shape sent to SingleFilesAsync is
        /// the shape FileWithMarkAsync returns.
        /// </summary>
        public string FileContent { get; set; }
        public string FileName { get; set; }
    }

    public class AddressInfo
    {
        public string Zip { get; set; }
        public string City { get; set; }
        public string Country { get; set; }
    }

    public class RequestProcessInfo
    {
        /// <summary>
        /// Values are serialized by their runtime type, so a bool goes out as JSON true or false,
        /// not as text.
        /// </summary>
        public IDictionary<string, object> Attributes { get; set; }
    }

    public class RequestProcessSimpleFileInfo
    {
        public FileRequestInfo Document { get; set; }
        public AddressInfo AddressInformation { get; set; }
        public IDictionary<string, object> Attributes { get; set; }
    }

    public class RequestDocsIds
    {
        public long[] Ids { get; set; }
    }

    public class RequestJobIds
    {
        public long[] Ids { get; set; }
    }

    public class StartProcessInfo
    {
        /// <summary>
        /// False commits the job through JobsPUTAsync.
        /// </summary>
        public bool IsRollback { get; set; }
    }
}
