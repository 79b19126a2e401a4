// Stand-in for TX Text Control (not served): reading and writing the text model as DOCX
// (DocumentFormat.OpenXml, form and merge fields kept), RTF and HTML as text, plain text
// and PDF (iTextSharp).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace TXTextControl
{
    internal static class Formats
    {
        private const double TwipsPerHundredth = 14.4;

        /// <summary>The file kind of a stream type: docx, rtf, html, txt or pdf; MSWord is read by its content.</summary>
        internal static string Kind(Enum type)
        {
            switch (type.ToString())
            {
                case "WordprocessingML": case "InternalUnicodeFormat": case "InternalFormat": return "docx";
                case "RichTextFormat": case "MSWord": return "rtf";
                case "HTMLFormat": return "html";
                case "AdobePDF": case "AdobePDFA": return "pdf";
                default: return "txt";
            }
        }

        internal static byte[] FromString(string buffer, Enum type) => Encoding.UTF8.GetBytes(buffer ?? "");

        internal static string ToText(TextPart part, Enum type) => Encoding.UTF8.GetString(Write(part, Kind(type), null));

        internal static void Read(TextDocument doc, byte[] data, string kind, LoadSettings settings)
        {
            if (data.Length > 1 && data[0] == 'P' && data[1] == 'K') kind = "docx";
            else if (kind == "docx" && data.Length > 4 && Encoding.ASCII.GetString(data, 0, 5) == "{\\rtf") kind = "rtf";
            doc.Clear();
            if (kind == "docx") ReadDocx(doc, data, settings);
            else Read(doc.Body, data, kind, settings);
        }

        internal static void Read(TextPart part, byte[] data, string kind, LoadSettings settings)
        {
            var text = Encoding.UTF8.GetString(data);
            switch (kind)
            {
                case "rtf": text = Rtf.ToText(text); break;
                case "html": text = WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(text, @"<(br|/p|/div|/h\d|/li)[^>]*>", "\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase), "<[^>]*>", "")); break;
                case "pdf": throw new NotSupportedException("PDF cannot be loaded into the text stand-in");
            }
            part.Replace(part.Buffer.Length, 0, text.Replace("\r\n", "\n"));
        }

        internal static byte[] Write(TextPart part, string kind, TextDocument doc)
        {
            switch (kind)
            {
                case "docx": return WriteDocx(doc ?? new TextDocument(part));
                case "rtf": return Encoding.ASCII.GetBytes(Rtf.FromText(part.Text));
                case "html": return Encoding.UTF8.GetBytes("<html><body>" + string.Join("", part.Text.Split('\n').Select(l => "<p>" + WebUtility.HtmlEncode(l) + "</p>")) + "</body></html>");
                case "pdf": return (doc ?? new TextDocument(part)).Pdf();
                default: return Encoding.UTF8.GetBytes(part.Text);
            }
        }

        private static void ReadDocx(TextDocument doc, byte[] data, LoadSettings settings)
        {
            using (var ms = new MemoryStream(data))
            using (var word = WordprocessingDocument.Open(ms, false))
            {
                var main = word.MainDocumentPart;
                ReadParagraphs(doc.Body, main.Document.Body, settings);
                var sect = main.Document.Body.Elements<W.SectionProperties>().LastOrDefault();
                if (sect != null)
                {
                    foreach (var r in sect.Elements<W.HeaderReference>())
                        ReadParagraphs(doc.HeadersAndFooters.Add(r.Type?.Value == W.HeaderFooterValues.First ? HeaderFooterType.FirstPageHeader : HeaderFooterType.Header),
                            ((HeaderPart)main.GetPartById(r.Id)).Header, settings);
                    foreach (var r in sect.Elements<W.FooterReference>())
                        ReadParagraphs(doc.HeadersAndFooters.Add(r.Type?.Value == W.HeaderFooterValues.First ? HeaderFooterType.FirstPageFooter : HeaderFooterType.Footer),
                            ((FooterPart)main.GetPartById(r.Id)).Footer, settings);
                    var size = sect.GetFirstChild<W.PageSize>();
                    if (size?.Width != null && size.Height != null)
                        doc.PageSize = new PageSize((float)(size.Width.Value / TwipsPerHundredth), (float)(size.Height.Value / TwipsPerHundredth));
                    var m = sect.GetFirstChild<W.PageMargin>();
                    if (m?.Left != null && m.Top != null && m.Right != null && m.Bottom != null)
                        doc.PageMargins = new PageMargins((float)(m.Left.Value / TwipsPerHundredth), (float)(m.Top.Value / TwipsPerHundredth), (float)(m.Right.Value / TwipsPerHundredth), (float)(m.Bottom.Value / TwipsPerHundredth));
                }
                if (settings != null) { settings.PageSize = doc.PageSize; settings.PageMargins = doc.PageMargins; }
            }
        }

        /// <summary>Reads paragraph text; FORMTEXT and MERGEFIELD fields become application fields.</summary>
        private static void ReadParagraphs(TextPart part, OpenXmlElement root, LoadSettings settings)
        {
            var first = true;
            foreach (var p in root.Descendants<W.Paragraph>())
            {
                if (!first) part.Replace(part.Buffer.Length, 0, "\n");
                first = false;
                string instr = null; W.FieldChar begin = null; int fieldStart = -1; var inResult = false;
                foreach (var e in p.Descendants())
                {
                    if (e.Ancestors<W.Paragraph>().First() != p) continue;
                    if (e is W.FieldChar fc)
                    {
                        var t = fc.FieldCharType?.Value;
                        if (t == W.FieldCharValues.Begin) { begin = fc; instr = ""; inResult = false; }
                        else if (t == W.FieldCharValues.Separate) { inResult = true; fieldStart = part.Buffer.Length; }
                        else if (t == W.FieldCharValues.End && instr != null)
                        {
                            if (fieldStart < 0) fieldStart = part.Buffer.Length;
                            AddField(part, instr, begin, fieldStart, settings);
                            instr = null; fieldStart = -1; inResult = false;
                        }
                    }
                    else if (e is W.FieldCode code && instr != null && !inResult) instr += code.Text;
                    else if (e is W.SimpleField sf)
                    {
                        var s = part.Buffer.Length;
                        part.Replace(s, 0, sf.InnerText);
                        AddField(part, sf.Instruction?.Value ?? "", null, s, settings);
                    }
                    else if (e is W.Text text && !(e.Parent?.Parent is W.SimpleField) && (instr == null || inResult)) part.Replace(part.Buffer.Length, 0, text.Text);
                    else if (e is W.TabChar) part.Replace(part.Buffer.Length, 0, "\t");
                    else if (e is W.Break) part.Replace(part.Buffer.Length, 0, "\n");
                }
            }
        }

        private static void AddField(TextPart part, string instr, W.FieldChar begin, int start, LoadSettings settings)
        {
            var words = instr.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (words.Length == 0) return;
            var type = words[0].ToUpperInvariant();
            if (settings?.ApplicationFieldTypeNames != null && !settings.ApplicationFieldTypeNames.Contains(type, StringComparer.OrdinalIgnoreCase)) return;
            if (type != "FORMTEXT" && type != "MERGEFIELD") return;
            string[] parameters;
            if (type == "MERGEFIELD") parameters = new[] { words.Length > 1 ? words[1].Trim('"') : "" };
            else parameters = begin?.FormFieldData?.Descendants().Where(x => x.GetAttributes().Any(a => a.LocalName == "val"))
                .Select(x => $"w:{x.LocalName} w:val=\"{x.GetAttributes().First(a => a.LocalName == "val").Value}\"").ToArray() ?? new string[0];
            var field = new ApplicationField(ApplicationFieldFormat.MSWordTXFormFields, type, null, parameters) { Owner = part, Start = start + 1, Length = part.Buffer.Length - start };
            field.Name = type == "MERGEFIELD" ? parameters[0] : begin?.FormFieldData?.GetFirstChild<W.FormFieldName>()?.Val?.Value;
            part.ApplicationFields.Items.Add(field);
        }

        private static byte[] WriteDocx(TextDocument doc)
        {
            using (var ms = new MemoryStream())
            {
                using (var word = WordprocessingDocument.Create(ms, WordprocessingDocumentType.Document))
                {
                    var main = word.AddMainDocumentPart();
                    main.Document = new W.Document(WriteParagraphs(doc.Body, new W.Body()));
                    var sect = new W.SectionProperties();
                    foreach (HeaderFooter hf in doc.HeadersAndFooters)
                    {
                        var first = hf.Type == HeaderFooterType.FirstPageHeader || hf.Type == HeaderFooterType.FirstPageFooter;
                        var kind = first ? W.HeaderFooterValues.First : W.HeaderFooterValues.Default;
                        if (hf.Type == HeaderFooterType.Header || hf.Type == HeaderFooterType.FirstPageHeader)
                        {
                            var hp = main.AddNewPart<HeaderPart>();
                            hp.Header = (W.Header)WriteParagraphs(hf, new W.Header());
                            sect.Append(new W.HeaderReference { Type = kind, Id = main.GetIdOfPart(hp) });
                        }
                        else
                        {
                            var fp = main.AddNewPart<FooterPart>();
                            fp.Footer = (W.Footer)WriteParagraphs(hf, new W.Footer());
                            sect.Append(new W.FooterReference { Type = kind, Id = main.GetIdOfPart(fp) });
                        }
                        if (first) sect.Append(new W.TitlePage());
                    }
                    sect.Append(new W.PageSize { Width = (UInt32Value)(uint)(doc.PageSize.Width * TwipsPerHundredth), Height = (UInt32Value)(uint)(doc.PageSize.Height * TwipsPerHundredth) });
                    var mg = doc.PageMargins;
                    sect.Append(new W.PageMargin { Left = (UInt32Value)(uint)(mg.Left * TwipsPerHundredth), Top = (int)(mg.Top * TwipsPerHundredth), Right = (UInt32Value)(uint)(mg.Right * TwipsPerHundredth), Bottom = (int)(mg.Bottom * TwipsPerHundredth) });
                    main.Document.Body.Append(sect);
                }
                return ms.ToArray();
            }
        }

        private static OpenXmlElement WriteParagraphs(TextPart part, OpenXmlElement root)
        {
            var text = part.Text;
            var fields = part.ApplicationFields.Items.OrderBy(f => f.Start).ToList();
            var pos = 0;
            foreach (var line in text.Split('\n'))
            {
                var p = new W.Paragraph();
                var end = pos + line.Length;
                var at = pos;
                foreach (var f in fields.Where(f => f.Start - 1 >= pos && f.Start - 1 < end || (f.Length == 0 && f.Start - 1 == end)))
                {
                    var s = f.Start - 1;
                    if (s > at) p.Append(Run(text.Substring(at, s - at)));
                    var len = Math.Min(f.Length, end - s);
                    var ff = new W.FormFieldData();
                    if (f.TypeName == "FORMTEXT")
                        foreach (var prm in f.Parameters ?? new string[0])
                        {
                            var m = System.Text.RegularExpressions.Regex.Match(prm, "^w:(\\w+) w:val=\"(.*)\"$");
                            if (!m.Success) continue;
                            OpenXmlElement x;
                            switch (m.Groups[1].Value)
                            {
                                case "name": x = new W.FormFieldName { Val = m.Groups[2].Value }; ff.Append(x); break;
                                case "statusText": ff.Append(new W.StatusText { Type = W.InfoTextValues.Text, Val = m.Groups[2].Value }); break;
                                case "default": (ff.GetFirstChild<W.TextInput>() ?? ff.AppendChild(new W.TextInput())).Append(new W.DefaultTextBoxFormFieldString { Val = m.Groups[2].Value }); break;
                                case "format": (ff.GetFirstChild<W.TextInput>() ?? ff.AppendChild(new W.TextInput())).Append(new W.Format { Val = m.Groups[2].Value }); break;
                                case "type": (ff.GetFirstChild<W.TextInput>() ?? ff.AppendChild(new W.TextInput())).Append(new W.TextBoxFormFieldType { Val = W.TextBoxFormFieldValues.Regular }); break;
                            }
                        }
                    // the schema's order: name and status text, then the text input's type, default and format
                    var input = ff.GetFirstChild<W.TextInput>();
                    if (input != null)
                    {
                        input.Remove();
                        ff.Append(new W.TextInput(input.Elements().OrderBy(e => e is W.TextBoxFormFieldType ? 0 : e is W.DefaultTextBoxFormFieldString ? 1 : 2).Select(e => e.CloneNode(true))));
                    }
                    var instr = f.TypeName == "MERGEFIELD" ? $" MERGEFIELD {(f.Parameters?.FirstOrDefault() ?? f.Name)} " : " FORMTEXT ";
                    p.Append(new W.Run(new W.FieldChar { FieldCharType = W.FieldCharValues.Begin, FormFieldData = f.TypeName == "FORMTEXT" ? ff : null }),
                        new W.Run(new W.FieldCode(instr) { Space = SpaceProcessingModeValues.Preserve }),
                        new W.Run(new W.FieldChar { FieldCharType = W.FieldCharValues.Separate }),
                        Run(text.Substring(s, Math.Max(0, len))),
                        new W.Run(new W.FieldChar { FieldCharType = W.FieldCharValues.End }));
                    at = s + Math.Max(0, len);
                }
                if (end > at) p.Append(Run(text.Substring(at, end - at)));
                root.Append(p);
                pos = end + 1;
            }
            return root;
        }

        private static W.Run Run(string text) => new W.Run(new W.Text(text) { Space = SpaceProcessingModeValues.Preserve });
    }
}
