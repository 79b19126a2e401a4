/*
 * Recipient record read back by the single-recipient GET and DELETE calls and listed in list
 * responses; the post and patch response types inherit it unchanged.
 */
using mimevel.apiclient.rapidmail.model;

namespace mimevel.apiclient.rapidmail.recipients.get;

public class Response
{
    public string id { get; set; }
    public string recipientlist_id { get; set; }
    public string email { get; set; }
    public string firstname { get; set; }
    public string lastname { get; set; }
    /// <summary>
    /// These fields are typed as object, so they accept whatever JSON value comes back, whether
    /// string, number or null.
    /// </summary>
    public object gender { get; set; }
    public object title { get; set; }
    public object zip { get; set; }
    public object birthdate { get; set; }
    public object extra1 { get; set; }
    public object extra2 { get; set; }
    public object extra3 { get; set; }
    public object extra4 { get; set; }
    public object extra5 { get; set; }
    public object extra6 { get; set; }
    public object extra7 { get; set; }
    public object extra8 { get; set; }
    public object extra9 { get; set; }
    public object extra10 { get; set; }
    public string mailtype { get; set; }
    public object foreign_id { get; set; }
    public string created_ip { get; set; }
    public string created_host { get; set; }
    public string created { get; set; }
    public string updated { get; set; }
    public string status { get; set; }
    /// <summary>
    /// Only the self, first and last links are mapped.
    /// </summary>
    public Links _links { get; set; }
}
