/*
 * Writes a filled TemplateSettings to XML and reads it back, checking that the hyphenation flag,
 * the main document's table and archive flag, and the single sub-document with its id and exclude
 * flag survive the round trip.
 */
using OutputPro.Core.Template;
using Xunit;

namespace OutputPro.Core.Tests
{
    public class TemplateSettingsTests
    {
        [Fact]
        public void SettingsWrittenToXmlReadBackWithTheirDocuments()
        {
            var settings = new TemplateSettings { IsHyphenationEnabled = true };
            settings.MainDocument.DetailTable = "Vertrag";
            settings.MainDocument.SeparateArchiveEntry = true;
            settings.SubDocuments.Add(new SubDocumentDefinition("R42") { Exclude = true });

            var read = TemplateSettings.FromXml(settings.ToXml());

            Assert.True(read.IsHyphenationEnabled);
            Assert.Equal("Vertrag", read.MainDocument.DetailTable);
            Assert.True(read.MainDocument.SeparateArchiveEntry);
            var sub = Assert.Single(read.SubDocuments);
            Assert.Equal("R42", sub.ReportId);
            Assert.True(sub.Exclude);
            // An empty string gives null rather than an empty settings object or an exception.
            Assert.Null(TemplateSettings.FromXml(""));
        }
    }
}
