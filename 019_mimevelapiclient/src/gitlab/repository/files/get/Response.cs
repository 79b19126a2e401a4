/*
 * Holds the JSON reply of a single repository file lookup; content is encoded as the encoding
 * field names, and the client decodes it when that is base64.
 */
namespace mimevel.apiclient.gitlab.repository.files.get;

public class Response
{
    public string file_name { get; set; }
    public string file_path { get; set; }
    public int size { get; set; }
    public string encoding { get; set; }     // base64
    public string content { get; set; }
    public string content_sha256 { get; set; }

    public string @ref { get; set; }
    public string blob_id { get; set; }
    public string commit_id { get; set; }
    public string last_commit_id { get; set; }

}
