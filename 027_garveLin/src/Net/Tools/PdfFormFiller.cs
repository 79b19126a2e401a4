/*
 * Wraps iTextSharp to inspect, fill, flatten, rotate, stamp images onto and attach files to PDF
 * forms, passing whole documents as streams or byte arrays. The query methods open a reader and
 * return an empty or false result when the file is not opened with full permissions. Otherwise
 * they build a stamper into a memory stream that is never read, only to reach its AcroFields. Fill
 * is the main path: it picks append or normal stamping from the usage rights, optionally encrypts,
 * sets values field by field while repairing font encodings, flattens the chosen fields and copies
 * the result into the output. The '~QRBarcode' field links Fill and AddImageWithDesc: Fill reports
 * its positions and hides it, and the image methods can fall back to those positions.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace garveLin.Net.Tools
{
    /// <summary>
    /// Static helpers; each call opens its own PdfReader, so calls share no state beyond the
    /// constant field name and FlattenAllFields.
    /// </summary>
    public static class PdfFormFiller
    {
        /// <summary>
        /// Name of a placeholder field whose widget rectangles mark where a QR barcode image goes;
        /// Fill hides it after setting it, and GetQRBarcodeFieldLocations and AddImageWithDesc read
        /// its positions.
        /// </summary>
        private const String qrBarcodeFieldName = "~QRBarcode";

        /// <summary>
        /// Returns the fully qualified names of all AcroForm fields, in the order the field map
        /// enumerates them; a reader without full permissions yields an empty array.
        /// </summary>
        public static String[] GetAvailableFields(Stream TemplatePdfInputStream)
        {
            iTextSharp.text.pdf.PdfReader pdfReader = new iTextSharp.text.pdf.PdfReader(TemplatePdfInputStream, true);
            // A file encrypted with restricted permissions is not stamped at all; callers get an
            // empty result instead of an exception.
            if (!pdfReader.IsOpenedWithFullPermissions)
            {
                return new String[0];
            }
            MemoryStream mstemplate = new MemoryStream();
            List<string> Fields = null;
            try
            {
                iTextSharp.text.pdf.PdfStamper pdfStamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, mstemplate);
                Fields = new List<string>(pdfStamper.AcroFields.Fields.Count);
                foreach (KeyValuePair<string, iTextSharp.text.pdf.AcroFields.Item> kvp in pdfStamper.AcroFields.Fields)
                {
                    Fields.Add(kvp.Key);
                }
            }
            catch (iTextSharp.text.pdf.BadPasswordException Ex)
            {

            }
            return Fields.ToArray();
        }

        /// <summary>
        /// Get a Dictionary containing field names with their coordinates: the first value is the page number,
        /// followed by LLx LLy URx URy
        /// </summary>
        public static Dictionary<string, float[]> GetAvailableFieldsWithCoordinates(Stream TemplatePdfInputStream)
        {
            return GetAvailableFieldsWithCoordinates_int(TemplatePdfInputStream, false);
        }

        /// <summary>
        /// Get a Dictionary containing field names with their coordinates: the first value is the page number,
        /// followed by LLx LLy URx URy; coordinates are transformed to top left corner of page
        /// </summary>
        public static Dictionary<string, float[]> GetAvailableFieldsWithCoordinatesTop(Stream TemplatePdfInputStream)
        {
            return GetAvailableFieldsWithCoordinates_int(TemplatePdfInputStream, true);
        }
        /// <summary>
        /// Shared worker for both coordinate getters. It keeps every non-signature field whose
        /// position array has more than four entries, that is, at least one group of page, llx,
        /// lly, urx, ury. With top set, only the first group's y values are flipped against that
        /// page's height. On an 842 pt page, lly 100 and ury 150 become 742 and 692, so index 2
        /// then holds the larger value. Groups for further widgets stay in bottom-up coordinates.
        /// </summary>
        public static Dictionary<string, float[]> GetAvailableFieldsWithCoordinates_int(Stream TemplatePdfInputStream, bool top)
        {
            iTextSharp.text.pdf.PdfReader pdfReader = new iTextSharp.text.pdf.PdfReader(TemplatePdfInputStream, true);
            Dictionary<string, float[]> ret = new Dictionary<string, float[]>();
            if (!pdfReader.IsOpenedWithFullPermissions)
            {
                return ret;
            }
            MemoryStream mstemplate = new MemoryStream();
            try
            {
                iTextSharp.text.pdf.PdfStamper pdfStamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, mstemplate);
                iTextSharp.text.pdf.AcroFields form = pdfStamper.AcroFields;
                foreach (KeyValuePair<string, iTextSharp.text.pdf.AcroFields.Item> kvp in pdfStamper.AcroFields.Fields)
                {
                    string key = kvp.Key;
                    if (form.GetFieldType(key) != iTextSharp.text.pdf.AcroFields.FIELD_TYPE_SIGNATURE)
                    {
                        float[] pos = pdfStamper.AcroFields.GetFieldPositions(key);
                        // A field without a widget gives null or a short array and is left out of
                        // the result.
                        if ((pos != null) && (pos.Length > 4))
                        {
                            ret.Add(key, pos);
                            if (top)
                            {
                                // The page number is the first float of the group and is cast to
                                // int to look up that page's size.
                                float height =pdfReader.GetPageSize((int)ret[key][0]).Height;
                                ret[key][4] = height - ret[key][4];
                                ret[key][2] = height - ret[key][2];
                            }
                        }
                    }
                }
            }
            catch (iTextSharp.text.pdf.BadPasswordException Ex)
            {

            }
            return ret;
        }
        public static Dictionary<string, float[]> GetAvailableSignatureFields(Stream TemplatePdfInputStream)
        {
            return GetAvailableSignatureFields_int(TemplatePdfInputStream, false);
        }

        /// <summary>
        /// Same as GetAvailableSignatureFields(Stream TemplatePdfInputStream), but the coordinates are transformed
        /// so that y is counted from the top instead of the bottom.
        /// </summary>
        public static Dictionary<string, float[]> GetAvailableSignatureFieldsTop(Stream TemplatePdfInputStream)
        {
            return GetAvailableSignatureFields_int(TemplatePdfInputStream, true);
        }
        /// <summary>
        /// Same filter as GetAvailableFieldsWithCoordinates_int, but it keeps only signature
        /// fields, and it wraps each field in its own try so that a NullReferenceException skips
        /// just that field.
        /// </summary>
        private static Dictionary<string, float[]> GetAvailableSignatureFields_int(Stream TemplatePdfInputStream, bool top)
        {
            iTextSharp.text.pdf.PdfReader pdfReader = new iTextSharp.text.pdf.PdfReader(TemplatePdfInputStream, true);
            Dictionary<string, float[]> ret = new Dictionary<string, float[]>();
            if (!pdfReader.IsOpenedWithFullPermissions)
            {
                return ret;
            }
            MemoryStream mstemplate = new MemoryStream();
            try
            {
                iTextSharp.text.pdf.PdfStamper pdfStamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, mstemplate);
                iTextSharp.text.pdf.AcroFields form = pdfStamper.AcroFields;
                foreach (KeyValuePair<string, iTextSharp.text.pdf.AcroFields.Item> kvp in pdfStamper.AcroFields.Fields)
                {
                    string key = kvp.Key;
                    if (form.GetFieldType(key) == iTextSharp.text.pdf.AcroFields.FIELD_TYPE_SIGNATURE)
                    {
                        try
                        {
                            float[] pos = pdfStamper.AcroFields.GetFieldPositions(key);
                            if ((pos != null) && (pos.Length > 4))
                            {
                                ret.Add(key, pos);
                                if (top)
                                {
                                    float height = pdfReader.GetPageSize((int)ret[key][0]).Height;
                                    ret[key][4] = height - ret[key][4];
                                    ret[key][2] = height - ret[key][2];
                                }
                            }
                        }
                        catch (NullReferenceException)
                        {
                        }
                    }
                }
            }
            catch (iTextSharp.text.pdf.BadPasswordException Ex)
            {

            }
            return ret;
        }

        /// <summary>
        /// Asks iText whether the named signature covers the whole document. Returns false when
        /// permissions are restricted or a BadPasswordException is thrown.
        /// </summary>
        public static bool SignatureFieldCoversWholeDocument(Stream TemplatePdfInputStream, string key)
        {
            iTextSharp.text.pdf.PdfReader pdfReader = new iTextSharp.text.pdf.PdfReader(TemplatePdfInputStream, true);
            if (!pdfReader.IsOpenedWithFullPermissions)
            {
                return false;
            }
            try
            {
                MemoryStream mstemplate = new MemoryStream();
                iTextSharp.text.pdf.PdfStamper pdfStamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, mstemplate);
                iTextSharp.text.pdf.AcroFields form = pdfStamper.AcroFields;
                return form.SignatureCoversWholeDocument(key);
            }
            catch (iTextSharp.text.pdf.BadPasswordException Ex)
            {

            }
            return false;
        }

        /// <summary>
        /// Returns true as soon as any signature field covers the whole document. Signature fields
        /// whose check throws NullReferenceException are passed over, and restricted or
        /// password-failing files give false.
        /// </summary>
        public static bool WholeDocumentIsCoverdBySignature(Stream TemplatePdfInputStream)
        {
            iTextSharp.text.pdf.PdfReader pdfReader = new iTextSharp.text.pdf.PdfReader(TemplatePdfInputStream, true);
            if (!pdfReader.IsOpenedWithFullPermissions)
            {
                return false;
            }
            MemoryStream mstemplate = new MemoryStream();
            try
            {
                iTextSharp.text.pdf.PdfStamper pdfStamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, mstemplate);
                iTextSharp.text.pdf.AcroFields form = pdfStamper.AcroFields;
                foreach (KeyValuePair<string, iTextSharp.text.pdf.AcroFields.Item> kvp in pdfStamper.AcroFields.Fields)
                {
                    string key = kvp.Key;
                    if (form.GetFieldType(key) == iTextSharp.text.pdf.AcroFields.FIELD_TYPE_SIGNATURE)
                    {
                        try
                        {
                            if (pdfStamper.AcroFields.SignatureCoversWholeDocument(key))
                            {
                                return true;
                            }
                        }
                        catch (NullReferenceException)
                        {
                        }
                    }
                }
            }
            catch (iTextSharp.text.pdf.BadPasswordException Ex)
            {

            }
            return false;
        }

        /// <summary>
        /// Page size in points, truncated to integers; for example, 595.3 x 841.9 becomes 595 x
        /// 841. Page numbers start at 1, as in PdfReader.
        /// </summary>
        public static PageSize GetPageSize(Stream TemplatePdfInputStream, int page)
        {
            iTextSharp.text.pdf.PdfReader pdfReader = new iTextSharp.text.pdf.PdfReader(TemplatePdfInputStream, true);
            iTextSharp.text.Rectangle r = pdfReader.GetPageSize(page);
            return new PageSize((int)(r.Width), (int)(r.Height));
        }

        /// <summary>
        /// Returns the page's /Rotate value as PdfReader reports it, in degrees.
        /// </summary>
        public static int GetPageRotation(Stream TemplatePdfInputStream, int page)
        {
            iTextSharp.text.pdf.PdfReader pdfReader = new iTextSharp.text.pdf.PdfReader(TemplatePdfInputStream, true);
            return pdfReader.GetPageRotation(page);
        }

        /// <summary>
        /// Adds degrees to the page's current rotation and writes the whole document anew. A value
        /// of -90 passes the check, since -90 % 90 is 0. A page at 90 rotated by 180 gets /Rotate
        /// 270; the sum is stored without wrapping, so 270 plus 180 stores 450.
        /// </summary>
        public static byte[] RotatePdfPage(Stream TemplatePdfInputStream, int page, int degrees)
        {
            if ((degrees % 90) != 0)
            {
                throw new ArgumentException("wrong degrees");
            }
            iTextSharp.text.pdf.PdfReader pdfReader = new iTextSharp.text.pdf.PdfReader(TemplatePdfInputStream, true);
            // The page dictionary belongs to the reader, so editing it here changes what the
            // stamper below writes out.
            iTextSharp.text.pdf.PdfDictionary pageDict = pdfReader.GetPageN(page);
            degrees += pdfReader.GetPageRotation(page);
            pageDict.Put(iTextSharp.text.pdf.PdfName.Rotate, new iTextSharp.text.pdf.PdfNumber(degrees));
            MemoryStream ms = new MemoryStream();
            // Closing the stamper writes the complete PDF, including the changed page dictionary,
            // into ms; the stamper is used only for this.
            new iTextSharp.text.pdf.PdfStamper(pdfReader, ms).Close();
            pdfReader.Close();
            return ms.ToArray();
        }


        /// <summary>
        /// True maps to FlattenAllFields, whose single '*' flattens everything; false means no
        /// flattening. No warning dialog is shown and no password is set.
        /// </summary>
        public static Dictionary<string, object> Fill(Stream TemplatePdfInputStream, Stream ResultPdfOutputStream, Dictionary<string, string> FieldValues, bool flatten)
        {
            return Fill(TemplatePdfInputStream, ResultPdfOutputStream, FieldValues, flatten ? FlattenAllFields : null, false, null);
        }

        /// <summary>
        /// Like the overload above, but a restricted template shows the warning dialog when
        /// showEncryptionWarning is true.
        /// </summary>
        public static Dictionary<string, object> Fill(Stream TemplatePdfInputStream, Stream ResultPdfOutputStream, Dictionary<string, string> FieldValues, bool flatten, bool showEncryptionWarning)
        {
            return Fill(TemplatePdfInputStream, ResultPdfOutputStream, FieldValues, flatten ? FlattenAllFields : null, showEncryptionWarning, null);
        }

        /// <summary>
        /// Fills the fields named in FieldValues. It returns a dictionary whose only entry,
        /// 'QRBarcodeLocations', holds the '~QRBarcode' positions as read before filling. A null or
        /// empty fieldsToFlatten keeps the form editable, a single '*' flattens all fields, and any
        /// other list flattens only those names. A restricted template or a bad password copies the
        /// template unchanged and returns an empty dictionary. Both streams must be seekable,
        /// because CopyStream and the final write reset Position.
        /// </summary>
        public static Dictionary<string, object> Fill(Stream TemplatePdfInputStream, Stream ResultPdfOutputStream, Dictionary<string, string> FieldValues, List<string> fieldsToFlatten, Boolean showEncryptionWarning, string protectPassword)
        {
            try
            {
                iTextSharp.text.pdf.PdfReader pdfReader = new iTextSharp.text.pdf.PdfReader(TemplatePdfInputStream, true);
                // Restricted files are passed through untouched so the caller still gets an
                // output; the dialog appears only on request.
                if (!pdfReader.IsOpenedWithFullPermissions)
                {
                    if (showEncryptionWarning)
                    {
                        ShowError("Achtung! Das PDF ist geschützt und kann daher nicht befüllt werden");
                    }
                    CopyStream(TemplatePdfInputStream, ResultPdfOutputStream);
                    return new Dictionary<string, object>();
                }
                MemoryStream mstemplate = new MemoryStream();
                iTextSharp.text.pdf.PdfStamper pdfStamper;
                // Files with a /Perms dictionary are stamped in append mode ('\0' keeps the
                // version, true appends an incremental update) when nothing is flattened. When
                // fields are to be flattened, the usage rights are stripped first and the file is
                // rewritten normally.
                if (HasReaderExtensions(pdfReader))
                {
                    if ((fieldsToFlatten == null) || (fieldsToFlatten.Count == 0))
                    {
                        pdfStamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, mstemplate, '\0', true);
                    }
                    else
                    {
                        RemoveUsageRights(pdfReader);
                        pdfStamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, mstemplate);
                    }
                }
                else
                {
                    // Files without /Perms are also rewritten normally; the call returns at once
                    // when /Perms is absent.
                    RemoveUsageRights(pdfReader);
                    pdfStamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, mstemplate);
                }
                if (!string.IsNullOrEmpty(protectPassword))
                {
                    // Only the owner password is set and the user password is null, so the file
                    // opens without a password. Printing, copying, form filling and screen readers
                    // stay allowed, and true selects 128-bit strength.
                    int permissions = iTextSharp.text.pdf.PdfWriter.ALLOW_PRINTING | iTextSharp.text.pdf.PdfWriter.ALLOW_COPY | iTextSharp.text.pdf.PdfWriter.ALLOW_FILL_IN | iTextSharp.text.pdf.PdfWriter.ALLOW_SCREENREADERS;
                    pdfStamper.SetEncryption(null, Encoding.UTF8.GetBytes(protectPassword), permissions, true);
                }
                iTextSharp.text.pdf.BaseFont arialUnicodeMS = null;
                iTextSharp.text.pdf.AcroFields form = pdfStamper.AcroFields;
                // The default top margin of 1 is used for generated text appearances. It is raised
                // for multi-line fields below and reset after every field.
                form.SetExtraMargin(0, 1);
                Dictionary<string, object> result = new Dictionary<string, object>();
                // Positions are read before any field is set or hidden, so they reflect the
                // template.
                result.Add("QRBarcodeLocations", GetQRBarcodeFieldLocations(form));
                // Fallback on-state name for checkboxes. Because it is declared outside the loop,
                // a checkbox with no usable appearance name keeps 'Ja' or the state found for an
                // earlier field.
                string st = "Ja";
                // Only fields present in the PDF are visited, so keys in FieldValues that match no
                // field have no effect.
                foreach (KeyValuePair<string, iTextSharp.text.pdf.AcroFields.Item> kvp in pdfStamper.AcroFields.Fields)
                {
                    string key = kvp.Key;
                    if (FieldValues.ContainsKey(key))
                    {
                        iTextSharp.text.pdf.AcroFields.Item fld = kvp.Value;
                        // The merged dictionary joins field and first-widget entries, so /FT, /Ff,
                        // /DR and /DA are found wherever they are defined.
                        iTextSharp.text.pdf.PdfDictionary fldDictMerged = fld.GetMerged(0);
                        iTextSharp.text.pdf.PdfName fldDictType = fldDictMerged.GetAsName(iTextSharp.text.pdf.PdfName.Ft);
                        string val = FieldValues[key];
                        // Button fields with a value of '-1', '1', 'true' or 'wahr' are set to
                        // their on-state; the comparison is exact, so 'True' does not count. Other
                        // values, such as 'Off', go to SetField unchanged.
                        if (iTextSharp.text.pdf.PdfName.Btn.Equals(fldDictType))
                        {
                            if ((val == "-1") || (val == "1") || (val.Equals("true", StringComparison.InvariantCulture)) || (val.Equals("wahr", StringComparison.InvariantCulture)))
                            {
                                // The on-state is a name in the first widget's normal appearance
                                // other than /Off and /No. With /Off and /Yes present, val becomes
                                // 'Yes'; when several names qualify, the last one enumerated wins.
                                foreach (KeyValuePair<iTextSharp.text.pdf.PdfName, iTextSharp.text.pdf.PdfObject> pair in fld.GetWidget(0).GetAsDict(iTextSharp.text.pdf.PdfName.Ap).GetAsDict(iTextSharp.text.pdf.PdfName.N))
                                {
                                    if (pair.Key.Equals(iTextSharp.text.pdf.PdfName.Off) || pair.Key.ToString().Equals("/No", StringComparison.InvariantCulture))
                                    {
                                        continue;
                                    }
                                    st = pair.Key.ToString();
                                }
                                // Appearance keys print as '/Yes', so the leading slash is trimmed
                                // before the value is passed to SetField.
                                val = st.TrimStart('/');
                            }                             
                        }

                        // Multi-line text fields, those with the FF_MULTILINE bit set in /Ff, get
                        // a top margin of 5.75 for this field only.
                        if (form.GetFieldType(key) == iTextSharp.text.pdf.AcroFields.FIELD_TYPE_TEXT)
                        {
                            iTextSharp.text.pdf.PdfNumber ff = fldDictMerged.GetAsNumber(iTextSharp.text.pdf.PdfName.Ff);
                            if (ff != null && (ff.IntValue & iTextSharp.text.pdf.PdfFormField.FF_MULTILINE) != 0)
                            {
                                form.SetExtraMargin(0, 5.75f);
                            }
                        }

                        // Fields carrying their own /DR resources have their fonts checked by
                        // FixFontEncoding before SetField builds the new appearance.
                        if (fld.GetMerged(0).Get(iTextSharp.text.pdf.PdfName.Dr) is iTextSharp.text.pdf.PdfDictionary)
                        {
                            iTextSharp.text.pdf.PdfString da = fld.GetMerged(0).GetAsString(iTextSharp.text.pdf.PdfName.Da);
                            iTextSharp.text.pdf.PdfDictionary dr = fld.GetMerged(0).GetAsDict(iTextSharp.text.pdf.PdfName.Dr);
                            iTextSharp.text.pdf.PdfDictionary fonts = dr != null ? dr.GetAsDict(iTextSharp.text.pdf.PdfName.Font) : null;
                            if (fonts != null)
                            {
                                if (da != null)
                                {
                                    // The /DA string starts with the font resource name; for
                                    // example, '/Helv 12 Tf 0 g' gives 'Helv', which is then
                                    // looked up in the /DR font dictionary.
                                    string[] tokens = da.ToString().Split(' ');
                                    iTextSharp.text.pdf.PdfIndirectReference fontRef = fonts.GetAsIndirectObject(new iTextSharp.text.pdf.PdfName(tokens[0].Substring(1)));
                                    FixFontEncoding(pdfReader, pdfStamper, form, ref arialUnicodeMS, key, fld, fontRef);
                                }
                                else
                                {
                                    // Without /DA, every font in the field's /DR is checked.
                                    foreach (KeyValuePair<iTextSharp.text.pdf.PdfName, iTextSharp.text.pdf.PdfObject> FNTkvp in fonts)
                                    {
                                        iTextSharp.text.pdf.PdfIndirectReference fontRef = (iTextSharp.text.pdf.PdfIndirectReference)FNTkvp.Value;
                                        FixFontEncoding(pdfReader, pdfStamper, form, ref arialUnicodeMS, key, fld, fontRef);
                                    }
                                }
                            }
                        }
                        // SetField builds the appearance with the current margin and any
                        // substituted font. The QR placeholder is hidden straight afterwards, so
                        // its value does not show.
                        form.SetField(key, val);
                        if (key == qrBarcodeFieldName)
                        {
                            HidePdfField(form, qrBarcodeFieldName);
                        }
                    }
                    // The margin is reset after every field, visited or not, so the 5.75 value
                    // never carries over to the next field.
                    form.SetExtraMargin(0, 1);
                }

                if ((fieldsToFlatten == null) || (fieldsToFlatten.Count == 0))
                {
                    pdfStamper.FormFlattening = false;
                }
                else
                {
                    // Only a list that is exactly one '*' means all fields; a '*' mixed with other
                    // names is passed to PartialFormFlattening like any name.
                    if ((fieldsToFlatten.Count == 1) && (fieldsToFlatten[0] == "*"))
                    {
                        pdfStamper.FormFlattening = true;
                    }
                    else
                    {
                        foreach (String flatten in fieldsToFlatten)
                        {
                            pdfStamper.PartialFormFlattening(flatten);
                        }
                        // After PartialFormFlattening calls, FormFlattening = true flattens only
                        // the registered fields.
                        pdfStamper.FormFlattening = true;
                    }
                }

                // Close writes the filled document into mstemplate; the buffer is then wrapped
                // read-only so CopyStream can rewind and read it from the start.
                pdfStamper.Close();

                mstemplate = new MemoryStream(mstemplate.ToArray(), false);
                // The output is overwritten from position 0 and truncated to the new length, so a
                // previously longer content leaves no trailing bytes.
                ResultPdfOutputStream.Position = 0;
                CopyStream(mstemplate, ResultPdfOutputStream);
                ResultPdfOutputStream.SetLength(ResultPdfOutputStream.Position);

                return result;
            }
            catch (iTextSharp.text.pdf.BadPasswordException Ex)
            {
                // A password failure during stamping gives the same pass-through as a restricted
                // file, but the dialog is shown regardless of showEncryptionWarning.
                ShowError("Achtung! Das PDF ist geschützt und kann daher nicht befüllt werden");
                CopyStream(TemplatePdfInputStream, ResultPdfOutputStream);
                return new Dictionary<string, object>();
            }
            catch (iTextSharp.text.DocumentException Ex)
            {
                throw;
            }
            catch (IOException Ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Shows a modal Windows Forms message box, so Fill waits for the user before it returns.
        /// </summary>
        private static void ShowError(String error)
        {
            MessageBox.Show(error);
        }

        /// <summary>
        /// Checks the font behind fontRef and adjusts the field in two cases. A 'UniKS-UTF16-H'
        /// encoding is replaced by Identity-H, and the field's text font becomes Arial Unicode MS,
        /// created once per Fill call and shared through the ref parameter. A resolvable font with
        /// no encoding found has /DR removed from the field's merged, widget and value
        /// dictionaries. Any other encoding, or an unresolvable font, leaves the field as it is.
        /// </summary>
        private static void FixFontEncoding(iTextSharp.text.pdf.PdfReader reader, iTextSharp.text.pdf.PdfStamper stamper, iTextSharp.text.pdf.AcroFields form, ref iTextSharp.text.pdf.BaseFont arialUnicodeMS, string fieldName, iTextSharp.text.pdf.AcroFields.Item field, iTextSharp.text.pdf.PdfIndirectReference fontRef)
        {
            // Resolved through the reader by object number; the result is null when fontRef is
            // null or the object is not a dictionary.
            iTextSharp.text.pdf.PdfDictionary fontDict = fontRef != null ? reader.GetPdfObject(fontRef.Number) as iTextSharp.text.pdf.PdfDictionary : null;
            string enc = null;
            if (fontDict != null)
            {
                iTextSharp.text.pdf.PdfName encPDFN = fontDict.GetAsName(iTextSharp.text.pdf.PdfName.Encoding);
                // The encoding is either a name directly on the font, or an indirect encoding
                // dictionary whose /Encoding name, or else its /BaseEncoding name, is used.
                if (encPDFN == null)
                {
                    iTextSharp.text.pdf.PdfIndirectReference encRef = fontDict.GetAsIndirectObject(iTextSharp.text.pdf.PdfName.Encoding);
                    if (encRef != null)
                    {
                        iTextSharp.text.pdf.PdfDictionary encDict = reader.GetPdfObject(encRef.Number) as iTextSharp.text.pdf.PdfDictionary;
                        encPDFN = encDict.GetAsName(iTextSharp.text.pdf.PdfName.Encoding);
                        if (encPDFN == null)
                        {
                            encPDFN = encDict.GetAsName(iTextSharp.text.pdf.PdfName.Baseencoding);
                        }
                    }
                }
                else
                {
                    encPDFN = fontDict.GetAsName(iTextSharp.text.pdf.PdfName.Encoding);
                }
                
                if (encPDFN != null)
                {
                    // DecodeName drops the leading slash and resolves #xx escapes, giving plain
                    // text to compare with 'UniKS-UTF16-H'.
                    enc = iTextSharp.text.pdf.PdfName.DecodeName(encPDFN.ToString());
                }
            }
            if (enc == "UniKS-UTF16-H")
            {
                // The font is loaded only for the first field that needs it and is registered as a
                // substitution font for the whole form.
                if (arialUnicodeMS == null)
                {
                    // Fixed Windows font path. Identity-H with embedding set to true lets the font
                    // cover characters beyond a single-byte encoding.
                    string arialuniTTF = @"C:\Windows\Fonts\ARIALUNI.TTF";
                    arialUnicodeMS = iTextSharp.text.pdf.BaseFont.CreateFont(arialuniTTF, "Identity-H", true);
                    stamper.AcroFields.AddSubstitutionFont(arialUnicodeMS);
                }

                // The font's /Encoding is rewritten to Identity-H to match the Arial Unicode font
                // set on the field next.
                fontDict.Put(iTextSharp.text.pdf.PdfName.Encoding, new iTextSharp.text.pdf.PdfName("Identity-H"));
                form.SetFieldProperty(fieldName, "textfont", arialUnicodeMS, null);

            }
            else if (fontDict != null && enc == null)
            {
                // /DR is removed from the merged, widget and value dictionaries of the first
                // widget, so no field-level resource entry remains on those objects.
                field.GetMerged(0).Remove(iTextSharp.text.pdf.PdfName.Dr);
                field.GetWidget(0).Remove(iTextSharp.text.pdf.PdfName.Dr);
                field.GetValue(0).Remove(iTextSharp.text.pdf.PdfName.Dr);
            }
        }

        /// <summary>
        /// Rewinds the source to 0 and copies in 512-byte chunks, stopping after the first read
        /// that returns fewer than 512 bytes; the source must be seekable. A 1300-byte source is
        /// copied as 512, 512 and 276 bytes.
        /// </summary>
        private static void CopyStream(Stream TemplatePdfInputStream, Stream ResultPdfOutputStream)
        {
            byte[] buffer = new byte[512];

            TemplatePdfInputStream.Position = 0;
            int read;
            do
            {
                read = TemplatePdfInputStream.Read(buffer, 0, buffer.Length);
                ResultPdfOutputStream.Write(buffer, 0, read);
            } while (read == buffer.Length);
        }

        /// <summary>
        /// Works in two passes. First, a stamper flattens the listed fields into a memory buffer
        /// after the usage rights are removed. Then that buffer is reread and every page is
        /// imported into ResultPdfOutputStream through PdfCopy. The Document is closed in finally,
        /// which also closes the PdfCopy writer on the output.
        /// </summary>
        public static void FlattenFormPartially(Stream TemplatePdfInputStream, Stream ResultPdfOutputStream,
            string[] FieldsToFlatten)
        {
            iTextSharp.text.pdf.PdfReader pdfReader;
            MemoryStream mstemplate;
            iTextSharp.text.Document document = new iTextSharp.text.Document();
            try
            {
                iTextSharp.text.pdf.PdfCopy writer = new iTextSharp.text.pdf.PdfCopy(document, ResultPdfOutputStream);
                // The document must be opened before pages can be added to the PdfCopy writer.
                document.Open();

                pdfReader = new iTextSharp.text.pdf.PdfReader(TemplatePdfInputStream, true);
                mstemplate = new MemoryStream();
                // Stripped so that the rewritten file carries no /UR or /UR3 entries from the
                // template.
                RemoveUsageRights(pdfReader);
                iTextSharp.text.pdf.PdfStamper pdfStamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, mstemplate);
                foreach (string tofl in FieldsToFlatten)
                {
                    pdfStamper.PartialFormFlattening(tofl);
                }
                pdfStamper.Close();

                // Reread from the flattened bytes; pages run from 1 to NumberOfPages inclusive.
                pdfReader = new iTextSharp.text.pdf.PdfReader(mstemplate.ToArray());
                for (var n = 1; n <= pdfReader.NumberOfPages; n++)
                {
                    writer.AddPage(writer.GetImportedPage(pdfReader, n));
                }

            }
            catch (iTextSharp.text.DocumentException Ex)
            {
                throw;
            }
            catch (IOException Ex)
            {
                throw;
            }
            finally
            {
                if (document != null)
                {
                    document.Close();
                }
            }

        }

        /// <summary>
        /// Returns true whenever the catalog has a /Perms dictionary, which is where usage-rights
        /// signatures such as /UR3 live. Fill and AddImageWithDesc use this result to choose append
        /// mode.
        /// </summary>
        public static Boolean HasReaderExtensions(iTextSharp.text.pdf.PdfReader reader)
        {
            iTextSharp.text.pdf.PdfDictionary perms = reader.Catalog.GetAsDict(iTextSharp.text.pdf.PdfName.Perms);
            if (perms != null)
            {
                if (reader.Catalog.Get(iTextSharp.text.pdf.PdfName.Perms) != null)
                {
                    return true;
                }
            }
            return false;
        }

        // Usage rights without removing these will destroy the Rights Enabled feature of Adobe Reader for saving user created data
        public static void RemoveUsageRights(Stream InputPdfStream, Stream ResultPdfOutputStream)
        {
            iTextSharp.text.pdf.PdfReader reader;
            iTextSharp.text.Document document = new iTextSharp.text.Document();
            try
            {
                var writer = new iTextSharp.text.pdf.PdfCopy(document, ResultPdfOutputStream);
                document.Open();
                reader = new iTextSharp.text.pdf.PdfReader(InputPdfStream, true);
                RemoveUsageRights(reader);
                for (var page = 1; page <= reader.NumberOfPages; page++)
                {
                    writer.AddPage(writer.GetImportedPage(reader, page));
                }
            }
            finally
            {
                document.Close();
            }
        }

        // Usage rights without removing these will destroy the Rights Enabled feature of Adobe Reader for saving user created data
        public static void RemoveUsageRights(iTextSharp.text.pdf.PdfReader reader)
        {
            iTextSharp.text.pdf.PdfDictionary perms = reader.Catalog.GetAsDict(iTextSharp.text.pdf.PdfName.Perms);
            if (perms == null)
            {
                return;
            }
            perms.Remove(iTextSharp.text.pdf.PdfName.Ur);
            perms.Remove(iTextSharp.text.pdf.PdfName.Ur3);
            if (perms.Size == 0)
            {
                reader.Catalog.Remove(iTextSharp.text.pdf.PdfName.Perms);
            }
        }

        /// <summary>
        /// Turns the '~QRBarcode' position array into one location per widget. The array holds five
        /// floats per widget (page, llx, lly, urx, ury), so 10 floats give two locations.
        /// </summary>
        public static QRBarcodeLocation[] GetQRBarcodeFieldLocations(iTextSharp.text.pdf.AcroFields fields)
        {
            if (fields.GetFieldItem(qrBarcodeFieldName) != null)
            {
                float[] qrbarrecpos = fields.GetFieldPositions(qrBarcodeFieldName);
                QRBarcodeLocation[] res = new QRBarcodeLocation[qrbarrecpos.Length / 5];
                for (int i = 0; i < qrbarrecpos.Length; i += 5)
                {
                    // FromLTRB receives lly as its top and ury as its bottom, so Top is the PDF
                    // lower edge and Height is ury minus lly. For example, page 1, 50, 700, 150,
                    // 800 gives Left 50, Top 700, Width 100 and Height 100.
                    res[i / 5] = new QRBarcodeLocation((int)qrbarrecpos[i], RectangleF.FromLTRB(qrbarrecpos[i + 1], qrbarrecpos[i + 2], qrbarrecpos[i + 3], qrbarrecpos[i + 4]));

                }
                return res;
            }
            else
            {
                // Without the field, a one-element array holding a default-constructed location is
                // returned.
                return new QRBarcodeLocation[]
                {
                    new QRBarcodeLocation()
                };
            }
        }

        /// <summary>
        /// Same as the next overload with protectPassword null.
        /// </summary>
        public static void AddQRBarcode(Stream inputStream, Stream oOut, Bitmap qrBitmap, QRBarcodeLocation[] QRBarcodeLocations)
        {
            AddQRBarcode(inputStream, oOut, qrBitmap, QRBarcodeLocations, null);
        }

        /// <summary>
        /// Draws qrBitmap in black and white at each location, with no description text; the
        /// QRBarcodeLocation array is passed where ImageLocation[] is expected.
        /// </summary>
        public static void AddQRBarcode(Stream inputStream, Stream oOut, Bitmap qrBitmap, QRBarcodeLocation[] QRBarcodeLocations, string protectPassword)
        {
            AddImageWithDesc(inputStream, oOut, qrBitmap, QRBarcodeLocations, protectPassword, null, Pdf.PdfImageColorMode.BlackWhite, enImageDescPosition.Bottom);
        }

        /// <summary>
        /// Stamps a copy of image onto each location's page and optionally writes description lines
        /// beside it. Locations come from the caller or, when the array is empty or its first entry
        /// is not valid, from the '~QRBarcode' field, which is then hidden. Entries with a page
        /// below 1 are skipped. oOut receives the whole stamped PDF when the stamper closes.
        /// </summary>
        public static void AddImageWithDesc(Stream inputStream, Stream oOut, Bitmap image, ImageLocation[] ImageLocations, string protectPassword, string[] ImageDescriptions, Pdf.PdfImageColorMode colorMode = Pdf.PdfImageColorMode.BlackWhite, enImageDescPosition descPostition = enImageDescPosition.Bottom)
        {
            iTextSharp.text.pdf.PdfReader pdfReader = new iTextSharp.text.pdf.PdfReader(inputStream, true);
            iTextSharp.text.pdf.PdfStamper stamper;

            // Append mode is used unless a password is requested on a file without a /Perms
            // dictionary; with a password and /Perms, append mode is combined with encryption.
            if (!string.IsNullOrEmpty(protectPassword))
            {
                if (HasReaderExtensions(pdfReader))
                {
                    stamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, oOut, '\0', true);
                }
                else
                {
                    stamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, oOut, '\0');
                }

                // These are the same owner-only encryption and permissions as in Fill.
                int permissions = iTextSharp.text.pdf.PdfWriter.ALLOW_PRINTING | iTextSharp.text.pdf.PdfWriter.ALLOW_COPY | iTextSharp.text.pdf.PdfWriter.ALLOW_FILL_IN | iTextSharp.text.pdf.PdfWriter.ALLOW_SCREENREADERS;
                stamper.SetEncryption(null, Encoding.UTF8.GetBytes(protectPassword), permissions, true);
            }
            else
            {
                stamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, oOut, '\0', true);
            }
            iTextSharp.text.pdf.AcroFields form = stamper.AcroFields;

            // Only the first entry's valid flag decides whether the placeholder field replaces the
            // caller's locations.
            if (ImageLocations.Length == 0 || !ImageLocations[0].valid)
            {
                if (form.GetFieldItem(qrBarcodeFieldName) != null)
                {
                    ImageLocation[] il = GetQRBarcodeFieldLocations(form);
                    ImageLocations = il;
                    HidePdfField(form, qrBarcodeFieldName);
                }
                else
                {
                    System.Diagnostics.Trace.TraceWarning("Neither QRBarcodeLocation was set, nor a field named " + qrBarcodeFieldName + "could be found in pdf");
                }
            }

            // Checked again because the fallback may have replaced the array, or left an invalid
            // one when the field is missing.
            if (ImageLocations.Length > 0 && ImageLocations[0].valid)
            {
                // i indexes ImageDescriptions; it advances only for drawn locations, because
                // skipped entries continue before the increment.
                int i = 0;
                foreach (ImageLocation QRBarcodeLocation in ImageLocations)
                {
                    if (QRBarcodeLocation.page < 1)
                    {
                        continue;
                    }
                    iTextSharp.text.pdf.PdfContentByte cb = stamper.GetOverContent(QRBarcodeLocation.page);
                    // new Bitmap(image) makes a copy, so setting 96 dpi before conversion leaves
                    // the caller's bitmap unchanged.
                    using (var img2 = new Bitmap(image))
                    {
                        img2.SetResolution(96.0F, 96.0F);
                        iTextSharp.text.Image img = Pdf.CreatePdfImage(img2, colorMode);
                        iTextSharp.text.Rectangle pdfsize = stamper.Reader.GetPageSize(QRBarcodeLocation.page);
                        // Left and Top give the PDF lower-left corner (see
                        // GetQRBarcodeFieldLocations).
                        float x = QRBarcodeLocation.position.Left;
                        float y = QRBarcodeLocation.position.Top;
                        // A negative x counts from the right edge: on a 595 pt wide page, -120
                        // gives 475. A negative y is only negated, so -30 becomes 30 from the
                        // bottom.
                        if (x < 0)
                        {
                            x = pdfsize.Width + x;
                        }

                        if (y < 0)
                        {
                            y = -QRBarcodeLocation.position.Top;
                        }

                        img.SetAbsolutePosition(x, y);
                        // ScaleToFit keeps the aspect ratio, so a square barcode in a 100 x 60 box
                        // is drawn 60 x 60, anchored at the lower-left corner.
                        img.ScaleToFit(QRBarcodeLocation.position.Width, QRBarcodeLocation.position.Height);
                        cb.AddImage(img, false);
                    }

                    // Descriptions are split on CRLF or LF, and each line is drawn 8 points below
                    // the previous one, starting at the baseline chosen by descPostition.
                    if (ImageDescriptions != null && ImageDescriptions.Length > i)
                    {
                        string[] lines = ImageDescriptions[i].Split(new[] { "\r\n", "\n" }, StringSplitOptions.None);
                        float x = QRBarcodeLocation.position.Left;
                        float y = QRBarcodeLocation.position.Top;
                        // Bottom starts 10 below the image's lower edge. Top raises the first
                        // baseline so the last line sits on the upper edge: 3 lines with Top 700
                        // and Height 100 give 816, 808 and 800.
                        switch (descPostition)
                        {
                            case enImageDescPosition.Bottom:
                                y -= 10;
                                break;
                            case enImageDescPosition.Top:
                                y += QRBarcodeLocation.position.Height + ((lines.Length - 1) * 8);
                                break;
                            // Left shifts x by 4 points per character of the longest line, so 20
                            // characters move it 80 points left; like Right, it starts at the
                            // image's upper edge.
                            case enImageDescPosition.Left:
                                int lengths = 0;
                                foreach (string line in lines)
                                {
                                    if (line.Length > lengths)
                                    {
                                        lengths = line.Length;
                                    }
                                }
                                x -= lengths * 4;
                                y += QRBarcodeLocation.position.Height;
                                break;
                            case enImageDescPosition.Right:
                                x += QRBarcodeLocation.position.Width;
                                y += QRBarcodeLocation.position.Height;
                                break;
                        }
                        // The parameterless CreateFont gives standard Helvetica, which is used
                        // here at 8 pt.
                        iTextSharp.text.pdf.BaseFont bf = iTextSharp.text.pdf.BaseFont.CreateFont();
                        cb.SetFontAndSize(bf, 8);
                        for (int n = 0; n < lines.Length; n++)
                        {
                            cb.SetTextMatrix(x, y);
                            cb.ShowText(lines[n]);
                            y -= 8;
                        }
                    }
                    i++;
                }
            }
            // Closing the stamper writes the result into oOut.
            stamper.Close();
            pdfReader.Close();
        }

        /// <summary>
        /// Hides a field in both appearance and behaviour: zero text size, white text, then the
        /// Invisible and Hidden annotation flags. The empty value set last regenerates the
        /// appearance with those settings.
        /// </summary>
        private static void HidePdfField(iTextSharp.text.pdf.AcroFields form, String fieldName)
        {
            form.SetFieldProperty(fieldName, "textsize", 0, null);
            form.SetFieldProperty(fieldName, "textcolor", iTextSharp.text.BaseColor.White, null);
            form.SetFieldProperty(fieldName, "flags", iTextSharp.text.pdf.PdfAnnotation.FLAGS_INVISIBLE | iTextSharp.text.pdf.PdfAnnotation.FLAGS_HIDDEN, null);
            form.SetField(fieldName, "");
        }

        /// <summary>
        /// Embeds attachmentData under attachmentName, compressed when compress is true, and stamps
        /// the result into resultPdfOutputStream. AddFileAttachment is called only when hide is
        /// false.
        /// </summary>
        public static void AddAttachment(Stream pdfInputStream, Stream resultPdfOutputStream, byte[] attachmentData, string attachmentName, string attachmentDescription, bool compress, bool hide)
        {
            iTextSharp.text.Document document = new iTextSharp.text.Document();
            try
            {
                document.Open();

                iTextSharp.text.pdf.PdfReader pdfReader = new iTextSharp.text.pdf.PdfReader(pdfInputStream, true);
                iTextSharp.text.pdf.PdfStamper pdfStamper = new iTextSharp.text.pdf.PdfStamper(pdfReader, resultPdfOutputStream);

                iTextSharp.text.pdf.PdfFileSpecification attachment = iTextSharp.text.pdf.PdfFileSpecification.FileEmbedded(pdfStamper.Writer, attachmentName, attachmentDescription, attachmentData, compress);
                if (!hide)
                {
                    pdfStamper.AddFileAttachment(attachmentDescription, attachment);
                }
                pdfStamper.Close();
            }
            catch (Exception Ex)
            {
                throw;
            }
            finally
            {
                if (document != null)
                {
                    document.Close();
                }
            }
        }

        /// <summary>
        /// This constructor form, with a RandomAccessFileOrArray and a null owner password, reads
        /// objects on demand rather than loading the whole file.
        /// </summary>
        public static iTextSharp.text.pdf.PdfReader OpenPdfReaderPartial(Stream pdfInputStream)
        {
            return new iTextSharp.text.pdf.PdfReader(new iTextSharp.text.pdf.RandomAccessFileOrArray(pdfInputStream,true), null);                           
        }

        /// <summary>
        /// Scans every object in the cross-reference table for streams of /Type /EmbeddedFile,
        /// instead of walking the name tree. With checkOnly, each hit adds null, so the count is
        /// what matters. With filetype set, the name at names_ai is tested for that extension and
        /// the first /EF stream of its file spec is added. Otherwise the raw stream bytes are
        /// added. Without /Names or /EmbeddedFiles, an empty list is returned.
        /// </summary>
        public static List<byte[]> GetAttachments(Stream pdfInputStream, int limit = -1, bool checkOnly = false, string filetype = "")
        {
            iTextSharp.text.pdf.PdfReader reader = OpenPdfReaderPartial(pdfInputStream);

            iTextSharp.text.pdf.PrStream stream;
            String filename;
            int names_ai = 0;
            iTextSharp.text.pdf.PdfDictionary namesCatalog = reader.Catalog.GetAsDict(iTextSharp.text.pdf.PdfName.Names);
            List<byte[]> ret = new List<byte[]>();
            if (namesCatalog == null)
            {
                return ret;
            }
            iTextSharp.text.pdf.PdfDictionary filespecs = namesCatalog.GetAsDict(iTextSharp.text.pdf.PdfName.Embeddedfiles);
            if (filespecs == null)
            {
                return ret;
            }
            iTextSharp.text.pdf.PdfArray names = filespecs.GetAsArray(iTextSharp.text.pdf.PdfName.Names);
            try
            {
                for (int i = 1; i < reader.XrefSize; ++i)
                {
                    iTextSharp.text.pdf.PdfObject pdfobj = reader.GetPdfObject(i);
                    if (pdfobj == null)
                        continue;
                    if (pdfobj.IsStream())
                    {
                        if (((iTextSharp.text.pdf.PrStream)pdfobj).Get(iTextSharp.text.pdf.PdfName.TYPE) == iTextSharp.text.pdf.PdfName.Embeddedfile)
                        {
                            // The /Names array alternates name string and file specification, so
                            // names_ai advances by 2 per embedded file in the filetype branch.
                            filename = names.GetAsString(names_ai).ToString();
                            if (checkOnly)
                            {
                                ret.Add(null);
                            }
                            else if (!filetype.Equals(""))
                            {
                                if (filename!=null && filename.EndsWithCI("." + filetype))
                                {
                                    iTextSharp.text.pdf.PdfDictionary refs = names.GetAsDict(names_ai + 1).GetAsDict(iTextSharp.text.pdf.PdfName.EF);
                                    foreach (iTextSharp.text.pdf.PdfName key in refs.Keys)
                                    {
                                        stream = (iTextSharp.text.pdf.PrStream)iTextSharp.text.pdf.PdfReader.GetPdfObject(refs.GetAsIndirectObject(key));
                                        ret.Add(iTextSharp.text.pdf.PdfReader.GetStreamBytes(stream));
                                        break;
                                    }
                                }
                                names_ai+=2;
                            }
                            else
                            {
                                ret.Add(iTextSharp.text.pdf.PdfReader.GetStreamBytes((iTextSharp.text.pdf.PrStream)pdfobj));
                            }
                            // A limit of -1 means no limit; a limit of 1 with checkOnly stops at
                            // the first embedded file, which gives a quick existence test.
                            if ((limit > -1) && (ret.Count>= limit))
                            {
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                // The reader is closed after the scan on every path, including when an exception
                // is thrown.
                if (reader != null)
                {
                    reader.Close();
                }
            }
            return ret;
        }

        /// <summary>
        /// Walks the /EmbeddedFiles /Names array in name/spec pairs and returns the first stream
        /// under /EF of the matching entry, or null when no pair matches. The bound Length - 1
        /// keeps i + 1 inside the array, so a trailing unpaired name is ignored.
        /// </summary>
        public static byte[] GetAttachment(Stream pdfInputStream, string searchedName)
        {
            iTextSharp.text.pdf.PdfReader reader = new iTextSharp.text.pdf.PdfReader(pdfInputStream, true);
            iTextSharp.text.pdf.PdfDictionary catalog = reader.Catalog;
            iTextSharp.text.pdf.PdfDictionary names = catalog.GetAsDict(iTextSharp.text.pdf.PdfName.Names);
            iTextSharp.text.pdf.PdfDictionary filespecs = names.GetAsDict(iTextSharp.text.pdf.PdfName.Embeddedfiles);
            iTextSharp.text.pdf.PdfArray namesArray = filespecs.GetAsArray(iTextSharp.text.pdf.PdfName.Names);
            for (int i = 0; i < namesArray.Length - 1; i += 2)
            {
                iTextSharp.text.pdf.PdfString fileName = namesArray.GetAsString(i);
                if (fileName == null || fileName.ToString() == searchedName)
                {
                    iTextSharp.text.pdf.PdfDictionary fileSpec = namesArray.GetAsDict(i + 1);
                    iTextSharp.text.pdf.PdfDictionary refs = fileSpec.GetAsDict(iTextSharp.text.pdf.PdfName.EF);
                    foreach (iTextSharp.text.pdf.PdfName key in refs.Keys)
                    {
                        iTextSharp.text.pdf.PrStream stream = (iTextSharp.text.pdf.PrStream)iTextSharp.text.pdf.PdfReader.GetPdfObject(refs.GetAsIndirectObject(key));
                        string filename2 = fileSpec.GetAsString(key).ToString();
                        return iTextSharp.text.pdf.PdfReader.GetStreamBytes(stream);
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// A single '*' entry that Fill treats as "flatten every field"; the bool overloads pass
        /// this list.
        /// </summary>
        public static List<String> FlattenAllFields = new List<string>(new string[] { "*" });
        /// <summary>
        /// Where AddImageWithDesc places description text relative to the image.
        /// </summary>
        public enum enImageDescPosition
        {
            Bottom,
            Top,
            Left,
            Right
        }
    }
}
