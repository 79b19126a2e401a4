/*
 * Converts attachments embedded in invoice XML into one shape of id, base name, extension and
 * bytes. The sources can be UBL document references or CII additional referenced documents. Each
 * GetAttachments overload filters a source array and calls the matching constructor for each entry
 * it keeps. Both constructors split a dotted name at its last dot; otherwise they derive the
 * extension from the MIME code, which throws for unsupported codes.
 */
using System.Collections.Generic;
using mimevel.einvoice.ubl;
using mimevel.einvoice.cii;
using mimevel.common;

namespace mimevel.einvoice
{
  public class Attachment
  {
    public string Id { get; set; }

    public string Extension { get; set; }

    public string FileName { get; set; }

    public byte[] Data { get; set; }

    /// <summary>
    /// UBL source: when there is no embedded binary object, only Id is set.
    /// </summary>
    public Attachment(DocumentReferenceType document)
    {
      Id = document.ID?.Value;

      // basic checks
      if (document.Attachment != null && document.Attachment.EmbeddedDocumentBinaryObject != null)
      {
        // is there a file name?
        if (mdCommonTools.IsNotEmpty(document.Attachment.EmbeddedDocumentBinaryObject.filename) && mdCommonTypes.MakeText(document.Attachment.EmbeddedDocumentBinaryObject.filename).Contains("."))
        {
          FileName = document.Attachment.EmbeddedDocumentBinaryObject.filename;
          // The name is split at the last dot, so "report.v2.pdf" gives Extension "pdf" and
          // FileName "report.v2".
          Extension = FileName.Substring(FileName.LastIndexOf('.') + 1); 
          FileName = FileName.Substring(0, FileName.LastIndexOf(".")); 
        } 
        else // determine extension from code
        {
          // Without a dotted file name, FileName stays null and only the extension is known.
          Extension = GetFileExtensionFromMimeType(mdCommonTypes.MakeText(document.Attachment.EmbeddedDocumentBinaryObject.mimeCode).ToLower()); 
        }

        // binary data
        Data = document.Attachment.EmbeddedDocumentBinaryObject.Value;
      }
    }

    /// <summary>
    /// CII source: the referenced document's Name is tried first, then the binary object's file
    /// name, whose base part is not kept. The bytes arrive as base64 text and are decoded.
    /// </summary>
    public Attachment(cii.Invoice.AdditionalReferencedDocument document)
    {
      FileName = document.Name;

      if (FileName.Contains("."))
      {
        Extension = FileName.Substring(FileName.LastIndexOf('.') + 1);
        FileName = FileName.Substring(0, FileName.LastIndexOf("."));
      }
      else if (mdCommonTools.IsNotEmpty(document.AttachmentBinaryObject.FileName) && document.AttachmentBinaryObject.FileName.Contains("."))
      {
        Extension = document.AttachmentBinaryObject.FileName.Substring(document.AttachmentBinaryObject.FileName.LastIndexOf('.') + 1);
      }
      else // determine extension from code
      {
        Extension = GetFileExtensionFromMimeType(mdCommonTypes.MakeText(document.AttachmentBinaryObject.MimeCode).ToLower());
      }

      if (mdCommonTools.IsNotEmpty(document.AttachmentBinaryObject.Text))
      {
        Data = System.Convert.FromBase64String(document.AttachmentBinaryObject.Text);
      }
    } // Attachment

    /// <summary>
    /// Compares the lower-cased MIME code against three exact values; anything else raises
    /// ArgumentException.
    /// </summary>
    private static string GetFileExtensionFromMimeType(string mimeType)
    {
      if (mdCommonTypes.MakeText(mimeType).ToLower() == "application/pdf")
      {
        return "pdf";
      }
      else if (mdCommonTypes.MakeText(mimeType).ToLower() == "application/jpg")
      {
        return "jpg";
      }
      else if (mdCommonTypes.MakeText(mimeType).ToLower() == "application/png")
      {
        return "png";
      }
      else
      {
        throw new System.ArgumentException("mimetype " + mimeType + " is not supported yet");
      }
    }

    public static List<Attachment> GetAttachments(DocumentReferenceType[] documents)
    {
      var result = new List<Attachment>();

      if (documents != null)
      {
        // only add if a valid attachment with pdf is found
        foreach (var doc in documents)
        {
          if (doc.Attachment != null && doc.Attachment.EmbeddedDocumentBinaryObject != null)
          {
            // Only PDF entries are kept, so the constructor's MIME fallback always resolves to
            // "pdf" here and cannot throw.
            if (mdCommonTypes.MakeText(doc.Attachment.EmbeddedDocumentBinaryObject.mimeCode).ToLower() == "application/pdf")
            { 
              result.Add(new Attachment(doc));
            }
          }
        }
      }

      return result;
    } // GetAttachments

    public static List<Attachment> GetAttachments(cii.Invoice.AdditionalReferencedDocument[] documents)
    {
      var result = new List<Attachment>();

      if (documents != null)
      {
        foreach (var doc in documents)
        {
          // Entries are kept whatever their MIME code, so an undotted name with an unsupported
          // code lets the constructor's ArgumentException escape this call.
          if (doc.AttachmentBinaryObject != null && mdCommonTools.IsNotEmpty(doc.AttachmentBinaryObject.Text))
          { 
            result.Add(new Attachment(doc));
          }
        }
      }

      return result;
    } // GetAttachments

  } // Attachment
}
