/*
 * Body for creating or updating a document definition; sortOrder may be null, and optional
 * defaults to true.
 */
using System;

namespace mimevel.apiclient.ident.idnow.documentdefinition.post
{
  public class Request
  {
    public String name { get; set; }
    public String identifier { get; set; }
    public String mimeType { get; set; }
    public bool optional { get; set; } = true;
    public int? sortOrder { get; set; }
    public String viewPolicy { get; set; }
  }
}
