using System.IO;
using System.IO.Compression;
using System.Text;
using Xunit;

namespace garveLin.Net.Tools.Tests
{
    public class DocXToolsTests
    {
        [Fact]
        public void CreatePDFFromWordWritesTheDocumentText()
        {
            var docx = new MemoryStream();
            using (var zip = new ZipArchive(docx, ZipArchiveMode.Create, true))
            using (var writer = new StreamWriter(zip.CreateEntry("word/document.xml").Open()))
                writer.Write("<w:document xmlns:w=\"http://schemas.openxmlformats.org/wordprocessingml/2006/main\"><w:body><w:p><w:r><w:t>Hallo Welt</w:t></w:r></w:p></w:body></w:document>");
            docx.Position = 0;
            var pdf = new MemoryStream();

            DocXTools.CreatePDFFromWord(docx, pdf, 1);

            var reader = new iTextSharp.text.pdf.PdfReader(pdf.ToArray());
            Assert.Equal(1, reader.NumberOfPages);
            Assert.Contains("(Hallo Welt)", Encoding.ASCII.GetString(reader.GetPageContent(1)));
        }
    }
}
