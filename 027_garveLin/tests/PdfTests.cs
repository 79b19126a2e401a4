using System.Drawing;
using Xunit;

// Under Mono, iTextSharp loaded by two test classes at once fails now and then ("Method has zero rva").
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace garveLin.Net.Tools.Tests
{
    public class PdfTests
    {
        [Fact]
        public void ConvertImageToPDFPlacesTheImageOnABlankA4Page()
        {
            using (var image = new Bitmap(200, 100))
            {
                var reader = new iTextSharp.text.pdf.PdfReader(Pdf.ConvertImageToPDF(image));
                Assert.Equal(1, reader.NumberOfPages);
                Assert.Equal(595, (int)reader.GetPageSize(1).Width);
                Assert.Contains("Do", System.Text.Encoding.ASCII.GetString(reader.GetPageContent(1)));
            }
        }
    }
}
