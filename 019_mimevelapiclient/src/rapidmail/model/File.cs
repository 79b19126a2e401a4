/*
 * Holds an import file as a content string and a type string.
 */
namespace mimevel.apiclient.rapidmail.model;
public class File
{
    public string content { get; set; }
    public string type { get; set; }
}
