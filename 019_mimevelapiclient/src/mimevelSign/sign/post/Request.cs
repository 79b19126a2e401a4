/*
 * XML config sent alongside the PDF. It serialises with a config root, writes contactInfo as
 * contactinfo, and nests the signature placements under a signatures element.
 */
using System;
using System.Xml.Serialization;
using mimevel.apiclient.mimevelSign.model;

namespace mimevel.apiclient.mimevelSign.sign.post;

[Serializable]
[XmlRoot(ElementName = "config")]
[XmlType(TypeName = "config")]
public class Request
{
    public string signer { get; set; }

    [XmlElement(ElementName = "contactinfo")] public string contactInfo { get; set; }

    public string location { get; set; }

    public string ip { get; set; }

    public string timestamp { get; set; }

    public string reason { get; set; }

    public Signatures signatures = new Signatures();
}
