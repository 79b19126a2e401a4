/*
 * Recipient body sent by CreateRecipient, and in serialized form by the UpdateRecipient overload
 * that takes a typed payload. Unlike the record read back, its extras are strings, and it adds ten
 * extrabig fields.
 */
using System;

namespace mimevel.apiclient.rapidmail.recipients.post;
public class Request
{
    //required
    public string email { get; set; }
    /// <summary>
    /// This is a value type, so when left unset it holds 0 rather than null.
    /// </summary>
    public int recipientlist_id { get; set; }
    public string? firstname { get; set; }
    public string? lastname { get; set; }
    public string? gender { get; set; }
    public string? title { get; set; }
    /// <summary>
    /// Numeric here, while the record read back holds zip as object.
    /// </summary>
    public int zip { get; set; }
    public string birthdate { get; set; }
    public string foreign_id { get; set; }
    public string mailtype { get; set; }
    public string extra1 { get; set; }
    public string extra2 { get; set; }
    public string extra3 { get; set; }
    public string extra4 { get; set; }
    public string extra5 { get; set; }
    public string extra6 { get; set; }
    public string extra7 { get; set; }
    public string extra8 { get; set; }
    public string extra9 { get; set; }
    public string extra10 { get; set; }
    public string extrabig1 { get; set; }
    public string extrabig2 { get; set; }
    public string extrabig3 { get; set; }
    public string extrabig4 { get; set; }
    public string extrabig5 { get; set; }
    public string extrabig6 { get; set; }
    public string extrabig7 { get; set; }
    public string extrabig8 { get; set; }
    public string extrabig9 { get; set; }
    public string extrabig10 { get; set; }
    public string created_ip { get; set; }
    public string created_host { get; set; }
    /// <summary>
    /// DateTime is a value type, so an unset activated holds DateTime.MinValue.
    /// </summary>
    public DateTime activated { get; set; }
}
