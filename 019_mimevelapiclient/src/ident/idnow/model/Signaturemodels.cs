/*
 * Signature placement data, used as the values of the document post Request's signatures
 * dictionary. SignaturePosition holds a page string, an integer box of left, width, bottom and
 * height, and textcontent and acrofield strings.
 */
using System;

namespace mimevel.apiclient.ident.idnow.model
{
  public class Signature
  {    
    public SignaturePosition position { get; set; }    
    public String type { get; set; }
    public bool optional { get; set; }
    public String singatureImage { get; set; }
    public String location { get; set; }
    public String signatureText { get; set; }
    public int signatureFontSize { get; set; }
    public String signatureImage { get; set; }
    public double signatureImageScale { get; set; }
  }

  public class SignaturePosition
  {
    public String page { get; set; }
    public int left { get; set; }
    public int width { get; set; }
    public int bottom { get; set; }
    public int height { get; set; }
    public String textcontent { get; set; }
    public String acrofield { get; set; }
  }
}
