using System.IO;
using System.Text;
using mimevel.common.Exceptions;
using SevenZip;
using Xunit;

namespace garveLin.Net.Tools.Tests
{
    public class SevenZipArchiveTests
    {
        // sample.7z: brief.txt and notiz.txt, LZMA in one solid block, as 7z writes it.
        private static readonly string SamplePath = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "sample.7z");

        [Fact]
        public void ExtractsTheSecondFileOfASolidBlockByName()
        {
            using (var archive = Archive.Open(SamplePath, true))
            {
                Assert.True(archive.ContainsFile("NOTIZ.TXT"));
                Assert.False(archive.ContainsFile("fehlt.txt"));
                Assert.Equal("zweite Datei\n", Encoding.UTF8.GetString(archive.Files["notiz.txt"].Read()));
                Assert.Equal("Hallo Archiv, hallo Welt. Hallo Archiv!\n", Encoding.UTF8.GetString(archive.Files["brief.txt"].Read()));
            }
        }

        [Fact]
        public void RejectsAFileThatIsNoArchive()
        {
            var path = Path.GetTempFileName();
            File.WriteAllText(path, "kein Archiv, nur Text mit mehr als zweiunddreissig Zeichen");
            Assert.Throws<MimevelException>(() => Archive.Open(path, true));
            File.Delete(path);
        }
    }
}
