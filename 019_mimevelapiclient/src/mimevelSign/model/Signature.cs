/*
 * XML model for where a signature goes: a page and a rectangle, written as attributes of a
 * signature element, plus a list type whose items serialise as repeated signature elements without
 * an extra wrapper.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace mimevel.apiclient.mimevelSign.model;

[XmlRoot(ElementName = "signature")]
public class Signature
{
    public Signature()
    {
    }

    public Signature(int page, int x, int y, int width, int height)
    {
        this.page = page;
        this.x = x;
        this.y = y;
        this.width = width;
        this.height = height;
    }

    [XmlAttribute]
    public int page { get; set; }

    [XmlAttribute]
    public int x { get; set; }

    [XmlAttribute]
    public int y { get; set; }

    [XmlAttribute]
    public int width { get; set; }

    [XmlAttribute]
    public int height { get; set; }
}

public class Signatures
{
    [XmlElement(ElementName = "signature")] public List<Signature> signatures = new List<Signature>();
}
