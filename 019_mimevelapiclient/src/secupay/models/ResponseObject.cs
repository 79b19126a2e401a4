/*
 * Base for returned objects with an object string, an id, and created and updated DateTimes; the @
 * lets the keyword object serve as a property name.
 */
using System;

namespace mimevel.apiclient.secupay.models;
public class ResponseObject
{
    public string @object { get; set; }
    public string id { get; set; }
    public DateTime created { get; set; }
    public DateTime updated { get; set; }
}
