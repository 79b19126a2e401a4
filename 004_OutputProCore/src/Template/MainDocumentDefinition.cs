/*
 * The main document, a DocumentDefinition whose Id is set to "main" when it is constructed.
 */
using System.Text.Json.Serialization;

namespace OutputPro.Core.Template
{
    public class MainDocumentDefinition : DocumentDefinition
    {
        [JsonIgnore()]
        public const string MainDocumentId = "main";

        public MainDocumentDefinition()
        {
            Id = MainDocumentId;
        }
    }
}
