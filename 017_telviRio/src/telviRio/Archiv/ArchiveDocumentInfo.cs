/*
 * Holds one document's metadata as a plain property bag for SOAP-encoded serialization. Each
 * property reads and writes its private backing field directly, with no validation or conversion.
 */
namespace telviRio.Archiv;

[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.Xml.Serialization.SoapTypeAttribute(Namespace="http://acquisition.soap.mimevel.com")]
public class ArchiveDocumentInfo
{

    /// <summary>
    /// Nullable so that a missing date can be carried as null; the delivery and read properties
    /// expose these fields as DateTime? and mark them IsNullable for serialization.
    /// </summary>
    private System.Nullable<System.DateTime> deliveryField;

    private string docDescriptionField;

    private string docNameField;

    private long documentIdField;

    private System.Nullable<System.DateTime> readField;

    private string recipientField;

    private string subjectField;

    /// <summary>
    /// IsNullable=true makes the SOAP serializer write a null value as an explicit nil element
    /// instead of leaving the element out. The same setting is on every string and nullable date
    /// property here.
    /// </summary>
    [global::System.Xml.Serialization.SoapElementAttribute(IsNullable=true)]
    public System.Nullable<System.DateTime> delivery {
        get {
            return this.deliveryField;
        }
        set {
            this.deliveryField = value;
        }
    }

    [global::System.Xml.Serialization.SoapElementAttribute(IsNullable=true)]
    public string docDescription {
        get {
            return this.docDescriptionField;
        }
        set {
            this.docDescriptionField = value;
        }
    }

    [global::System.Xml.Serialization.SoapElementAttribute(IsNullable=true)]
    public string docName {
        get {
            return this.docNameField;
        }
        set {
            this.docNameField = value;
        }
    }

    /// <summary>
    /// This is the only property without a SoapElement attribute. A long cannot be null, so a new
    /// instance reports 0 until a value is set.
    /// </summary>
    public long documentId {
        get {
            return this.documentIdField;
        }
        set {
            this.documentIdField = value;
        }
    }

    [global::System.Xml.Serialization.SoapElementAttribute(IsNullable=true)]
    public System.Nullable<System.DateTime> read {
        get {
            return this.readField;
        }
        set {
            this.readField = value;
        }
    }

    [global::System.Xml.Serialization.SoapElementAttribute(IsNullable=true)]
    public string recipient {
        get {
            return this.recipientField;
        }
        set {
            this.recipientField = value;
        }
    }

    [global::System.Xml.Serialization.SoapElementAttribute(IsNullable=true)]
    public string subject {
        get {
            return this.subjectField;
        }
        set {
            this.subjectField = value;
        }
    }

    /// <summary>
    /// Leaves every field at its default (null strings and dates, documentId 0), which is the state
    /// a serializer then fills in.
    /// </summary>
    public ArchiveDocumentInfo()
    {
    }
}
