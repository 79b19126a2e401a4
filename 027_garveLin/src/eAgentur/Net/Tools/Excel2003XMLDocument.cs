/*
 * Converts between a DataTable and the Excel 2003 XML spreadsheet format. Loading accepts a path,
 * a reader or a parsed XmlDocument and hands all three to one reader. That reader walks the Row
 * elements, builds the columns from the first row it reads and adds one DataRow per XML row.
 * Saving writes a header row of captions and then one row per DataRow through an XmlWriter. A
 * small disposable helper opens an element in the spreadsheet namespace and closes it on disposal,
 * so nested using blocks mirror the element tree. Dates are written in the sortable "s" pattern,
 * the same 19 characters the loader parses.
 */
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using mimevel.common.Exceptions;

namespace garveLin.Net.Tools;

public class Excel2003XMLDocument
{
	/// <summary>
	/// Parses the whole file at the path, then delegates to the XmlDocument overload.
	/// </summary>
	public static DataTable LoadExcelXMLDoc(string xmlPath, int skipRows, bool firstRowContainsHeaders)
	{
		XmlDocument xmldoc = new XmlDocument();
		xmldoc.Load(xmlPath);
		return LoadExcelXMLDoc(xmldoc, skipRows, firstRowContainsHeaders);
	}

	public static DataTable LoadExcelXMLDoc(StreamReader xmlStream, int skipRows, bool firstRowContainsHeaders)
	{
		XmlDocument xmldoc = new XmlDocument();
		xmldoc.Load(xmlStream);
		return LoadExcelXMLDoc(xmldoc, skipRows, firstRowContainsHeaders);
	}

	/// <summary>
	/// skipRows is a zero-based index into the Row elements of all worksheets taken together and
	/// must be below their count. Otherwise the indexer yields null and the call fails. The row at
	/// skipRows defines the column names and types, and it is also added as the first DataRow.
	/// </summary>
	public static DataTable LoadExcelXMLDoc(XmlDocument xmldoc, int skipRows, bool firstRowContainsHeaders)
	{
		DataTable targetTable = new DataTable();
		XmlNamespaceManager xmlnsManager = new XmlNamespaceManager(xmldoc.NameTable);
		string ss = "urn:schemas-microsoft-com:office:spreadsheet";
		xmlnsManager.AddNamespace("ss", ss);
		xmlnsManager.AddNamespace("xlxml", "urn:schemas-microsoft-com:office:excel");
        // Only the first Table found supplies ss:ExpandedColumnCount. Lookups through
        // Attributes["ss:..."] match the qualified name, so the document must use the ss prefix
        // for them. The Index lookup below goes by namespace URI instead.
        XmlNode table = xmldoc.DocumentElement.SelectNodes("ss:Worksheet/ss:Table", xmlnsManager)[0];
		XmlNodeList rows = xmldoc.DocumentElement.SelectNodes("ss:Worksheet/ss:Table/ss:Row", xmlnsManager);
        XmlNodeList cellNodes = rows[skipRows].SelectNodes("ss:Cell/ss:Data", xmlnsManager);
		XmlNodeList cellNodes2 = rows[skipRows].SelectNodes("ss:Cell/ss:Data", xmlnsManager);
        string[] textCells = new string[cellNodes.Count];
        // The row buffer is capped by both the declared column count and the number of
        // Data-bearing cells in the first row read. For example, ExpandedColumnCount 5 with 3 such
        // cells gives 3 slots, and values for later slots are dropped.
        object[] values = new object[Math.Min(Int32.Parse(table.Attributes["ss:ExpandedColumnCount"].Value), textCells.Length)];
		for (int i = skipRows; i < rows.Count; i++)
		{
			// The buffer is reused for every row, so clearing it keeps a cell that is missing in
			// this row from inheriting the previous row's value.
			Array.Clear(values, 0, values.Length);
			cellNodes2 = rows[i].SelectNodes("ss:Cell", xmlnsManager);
			int cell = 0;
			foreach (XmlElement cellNode in cellNodes2)
			{
				// ss:Index is 1-based and marks a cell that follows skipped empty ones, so Index 4
				// moves cell to 3. Math.Max stops the position from moving backwards.
				if (!string.IsNullOrEmpty(cellNode.GetAttribute("Index", ss)))
				{
					int targetIndex = int.Parse(cellNode.GetAttribute("Index", ss)) - 1;
					cell = Math.Max(cell, targetIndex);
				}
                object cellValue = null;
                Type columnType = typeof(string);
                XmlElement dataNode = (XmlElement)cellNode.SelectSingleNode("ss:Data", xmlnsManager);
                string cellType = dataNode != null && dataNode.Attributes["ss:Type"] != null ? dataNode.Attributes["ss:Type"].Value : null;
                // Types other than String, DateTime and Number, such as Boolean, keep the string
                // default.
                if (string.IsNullOrEmpty(cellType) || cellType == "String")
                {
                    columnType = typeof(string);
                }
                else if (cellType == "DateTime")
                {
                    columnType = typeof(System.DateTime);
                }
                else if (cellType == "Number")
                {
                    columnType = typeof(double);
                }

                // Columns are defined only from the first row read, one per Cell element, so their
                // types come from that row's cells. Without headers the names are Column0, Column1
                // and so on, using the Index-adjusted position. DataTable rejects duplicate column
                // names.
                if (i == skipRows)
				{
					if (firstRowContainsHeaders)
					{
						targetTable.Columns.Add(cellNode.InnerText, columnType);
					}
					else
					{
						targetTable.Columns.Add(string.Format("Column{0}", cell), columnType);
					}
				}
                if (columnType == typeof(string))
                {
                    cellValue = cellNode.InnerText;
                }
                else if (columnType == typeof(double))
                {
                    // Number text is parsed with the invariant culture, the form SaveExcelXMLDoc
                    // writes. Text that is not numeric throws.
                    cellValue = double.Parse(cellNode.InnerText, NumberFormatInfo.InvariantInfo);
                }
                else if (columnType == typeof(System.DateTime))
                {
                    try
                    {
                        var str = cellNode.InnerText;
                        // Keeping only the first 19 characters, the length of the "s" pattern,
                        // drops fractional seconds and any UTC offset. The clock time is therefore
                        // taken exactly as written.
                        if (str.Length > 19) { 
                            // Fehler bei Datenvalidierung: ss:Type="DateTime">2024-04-30T12:03:43.0000000+02:00</Data>
                            str = str.Substring(0, 19);
                        }
                        cellValue = System.DateTime.ParseExact(str, "s", DateTimeFormatInfo.InvariantInfo);
                    }
                    catch (System.Exception)
                    {
                        // Fallback for text the exact pattern rejects; it parses the untruncated
                        // text.
                        try
                        {
                            cellValue = System.DateTime.Parse(cellNode.InnerText, DateTimeFormatInfo.InvariantInfo);
                        }
                        catch (System.Exception additionalError)
                        {
                            // The reported row is the zero-based index into all Row elements, and
                            // the column is the current slot.
                            throw new MimevelException("Fehler beim konvertieren des Wertes " + cellNode.InnerText + " in ein DateTime-Objekt. Zeile " + i + " Spalte: " + cell, additionalError);
                        }
                    }
                }
                // Cells past the buffer width are still read and converted, but they are not
                // stored.
                if (cell >= 0 && cell < values.Length)
                {
                    values[cell] = cellValue;
                }
                cell++;
			}
			// A row is added even when none of its cells was stored, which leaves all its fields
			// DBNull.
			DataRow row = targetTable.Rows.Add();
			for (int i2 = 0; i2 < values.Length; i2++)
			{
				if (values[i2] != null)
				{
					// Each stored value is assigned as its ToString() text, so the column's
					// DataType governs how that text is taken back.
					row[i2] = values[i2].ToString();
				}
			}
		}
		return targetTable;
	}

    /// <summary>
    /// FileMode.Create overwrites an existing file, and the using block closes the file stream
    /// afterwards.
    /// </summary>
    public static void SaveExcelXMLDoc(DataTable dt, string xmlPath, string worksheetTitle, Func<object, object> convertValue = null)
    {
        using (Stream stream = new FileStream(xmlPath, FileMode.Create))
        {
            SaveExcelXMLDoc(dt, new StreamWriter(stream), worksheetTitle, convertValue);
        }
	}

    public static void SaveExcelXMLDoc(DataTable table, StreamWriter xmlStream, string worksheetTitle, Func<object, object> convertValue = null)
    {
        XmlWriter writer = null;
        try
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            settings.NewLineChars = "\r\n";
            writer = XmlWriter.Create(xmlStream, settings);

            string ss = "urn:schemas-microsoft-com:office:spreadsheet";
            writer.WriteStartDocument(standalone: true);
            // The mso-application processing instruction marks the file as an Excel sheet for the
            // program that opens it.
            writer.WriteProcessingInstruction("mso-application", "progid=\"Excel.Sheet\"");

            // Workbook is written in the spreadsheet namespace without a prefix, which makes that
            // namespace the default. The raw Styles block and every helper element inherit it.
            writer.WriteStartElement("Workbook", ss);
            writer.WriteAttributeString("xmlns", "o", null, "urn:schemas-microsoft-com:office:office");
            writer.WriteAttributeString("xmlns", "x", null, "urn:schemas-microsoft-com:office:excel");
            writer.WriteAttributeString("xmlns", "ss", null, ss);
            writer.WriteAttributeString("xmlns", "html", null, "http://www.w3.org/TR/REC-html40");
            // Raw markup bypasses the writer's checks and must follow all Workbook attributes,
            // because any content closes the start tag. Its ss: prefix relies on the declaration
            // just written. Style s21 is the date format that DateTime cells reference below.
            writer.WriteRaw("<Styles>" +
                            "<Style ss:ID=\"Default\" ss:Name=\"Normal\">" +
                            "<Alignment ss:Vertical=\"Bottom\"/>" +
                            "</Style>\r\n" +
                            "<Style ss:ID=\"s21\">" +
                            "<NumberFormat ss:Format=\"Short Date\"/>" +
                            "</Style>" +
                            "</Styles>");
            using (XmlWriterElementHelper.Start(writer, "Worksheet"))
            {
                writer.WriteAttributeString("Name", ss, worksheetTitle);

                using (XmlWriterElementHelper.Start(writer, "Table"))
                {
                    writer.WriteAttributeString("ExpandedColumnCount", ss, table.Columns.Count.ToString());
                    // One extra row accounts for the header, so 10 DataRows give 11.
                    writer.WriteAttributeString("ExpandedRowCount", ss, (table.Rows.Count + 1).ToString());
                    writer.WriteAttributeString("FullColumns", ss, table.Columns.Count.ToString());
                    writer.WriteAttributeString("FullRows", ss, (table.Rows.Count + 1).ToString());
                    writer.WriteAttributeString("DefaultColumnWidth", ss, "60");
                    writer.WriteAttributeString("DefaultRowHeight", ss, "15");

                    using (XmlWriterElementHelper.Start(writer, "Row"))
                    {
                        // Header cells are always typed String and show the column's Caption, or
                        // its ColumnName when the caption is empty.
                        foreach (DataColumn col in table.Columns)
                        {
                            using (XmlWriterElementHelper.Start(writer, "Cell"))
                            {
                                using (XmlWriterElementHelper.Start(writer, "Data"))
                                {
                                    writer.WriteAttributeString("Type", ss, "String");
                                    if (!string.IsNullOrEmpty(col.Caption))
                                    {
                                        writer.WriteString(col.Caption);
                                    }
                                    else
                                    {
                                        writer.WriteString(col.ColumnName);
                                    }
                                }
                            }
                        }
                    }

                    foreach (DataRow row in table.Rows)
                    {
                        using (XmlWriterElementHelper.Start(writer, "Row"))
                        {
                            foreach (DataColumn col in table.Columns)
                            {
                                using (XmlWriterElementHelper.Start(writer, "Cell"))
                                {
                                    // The date style is set on every DateTime cell, even one that
                                    // ends up with no Data element.
                                    if (col.DataType == typeof(System.DateTime))
                                    {
                                        writer.WriteAttributeString("StyleID", ss, "s21");
                                    }
                                    var val = row[col];
                                    // The converter receives each raw value, DBNull included, and
                                    // returning null or DBNull leaves the cell empty. The Type
                                    // chosen below follows the column's DataType, not the
                                    // converted value. For double, decimal and DateTime columns
                                    // the converter must therefore return that same type, or the
                                    // casts throw.
                                    if (convertValue != null)
                                    {
                                        val = convertValue(val);
                                    }
                                    if (val != null && val != System.DBNull.Value)
                                    {
                                        using (XmlWriterElementHelper.Start(writer, "Data"))
                                        {
                                            string value = val.ToString();
                                            if (col.DataType == typeof(string))
                                            {
                                                writer.WriteAttributeString("Type", ss, "String");
                                            }
                                            else if (col.DataType == typeof(int))
                                            {
                                                writer.WriteAttributeString("Type", ss, "Number");
                                            }
                                            else if (col.DataType == typeof(double))
                                            {
                                                writer.WriteAttributeString("Type", ss, "Number");
                                                // Invariant formatting keeps a dot as the decimal
                                                // separator whatever the current culture. For
                                                // example, 1234.5 is written as "1234.5" rather than
                                                // "1234,5", which is what the loader parses back.
                                                value = ((double)val).ToString(NumberFormatInfo.InvariantInfo);
                                            }
                                            else if (col.DataType == typeof(decimal))
                                            {
                                                writer.WriteAttributeString("Type", ss, "Number");
                                                value = ((decimal)val).ToString(NumberFormatInfo.InvariantInfo);
                                            }
                                            else if (col.DataType == typeof(System.DateTime))
                                            {
                                                writer.WriteAttributeString("Type", ss, "DateTime");
                                                // The "s" pattern gives yyyy-MM-ddTHH:mm:ss with no
                                                // fraction or offset, exactly the form the loader
                                                // reads.
                                                value = ((System.DateTime)val).ToString("s");
                                            }
                                            else
                                            {
                                                // Any other column type is written as its ToString()
                                                // text and typed String.
                                                writer.WriteAttributeString("Type", ss, "String");
                                            }
                                            writer.WriteString(value);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Closes the still-open Workbook element and ends the document.
            writer.WriteEndDocument();
        }
        catch (System.Exception)
        {
            throw;
        }
        finally
        {
            // The writer is closed on both the success and the failure path.
            if (writer != null)
            {
                writer.Close();
            }
        }
    }



    /// <summary>
    /// Writes a start element in the spreadsheet namespace on construction and its end element on
    /// Dispose, so one using block brackets exactly one element. Attributes must be written inside
    /// the block before any child content. Each instance must be disposed exactly once, in reverse
    /// order of creation.
    /// </summary>
    internal class XmlWriterElementHelper : IDisposable
	{
		XmlWriter writer;
		string name;

		internal XmlWriterElementHelper(XmlWriter writer, string name)
		{
			this.writer = writer;
			this.name = name;
			string ss = "urn:schemas-microsoft-com:office:spreadsheet";
			this.writer.WriteStartElement(name, ss);
		}

		public void Dispose()
		{
			writer.WriteEndElement();
		}

		internal static IDisposable Start(XmlWriter writer, string name)
		{
			return new XmlWriterElementHelper(writer, name);
		}
	}
}
