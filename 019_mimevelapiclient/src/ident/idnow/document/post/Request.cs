/*
 * Body for UpdateSingleDocument: a version, a name and signatures keyed by string, starting empty.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.ident.idnow.document.post
{
  public class Request
  {
    public String version { get; set; }
    public String name { get; set; }
    public Dictionary<String, model.Signature> signatures = new Dictionary<string, model.Signature>();
  }
}
