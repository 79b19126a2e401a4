/*
 * Data-only types that describe a document version. DocVersion holds dates, identifiers, flags and
 * URLs as plain properties, and it nests FileData, which in turn holds a Stream with a URL. None
 * of the types has logic; they only hold values set by whoever fills them.
 */
namespace mimevel.apiclient.elo.models
{
    public class DocVersion
    {
        public string accessDateIso { get; set; }
        public string comment { get; set; }
        public string createDateIso { get; set; }
        public bool deleted { get; set; }
        public string ext { get; set; }
        public string contentType { get; set; }
        public FileData fileData { get; set; }
        public string guid { get; set; }
        public int id { get; set; }
        public string md5 { get; set; }
        public bool milestone { get; set; }
        public int ownerId { get; set; }
        public string ownerName { get; set; }
        public int pathId { get; set; }
        public int pathId2 { get; set; }
        public string previewUrl { get; set; }
        /// <summary>
        /// The size is kept as a string, not a number, so callers must parse it before doing
        /// arithmetic.
        /// </summary>
        public string size { get; set; }
        public string tStamp { get; set; }
        public string updateDateIso { get; set; }
        public string url { get; set; }
        public string version { get; set; }
        public bool workVersion { get; set; }
        public int encryptionSet { get; set; }
        public int nbOfValidSignatures { get; set; }
        public string relativeFilePath { get; set; }
        public string tStampSync { get; set; }
    }
    public class FileData
    {
        /// <summary>
        /// With no System.IO import, Stream here resolves to the models class below, not
        /// System.IO.Stream.
        /// </summary>
        public Stream stream { get; set; }
    }
    /// <summary>
    /// This class holds only a URL. It is separate from the nested Stream in the upload response,
    /// which holds a streamId instead.
    /// </summary>
    public class Stream
    {
        public string url { get; set; }
    }
}
