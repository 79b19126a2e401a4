/*
 * Request body naming a template; it is serialized as templateId and is empty, not null, by
 * default.
 */
using System.Text.Json.Serialization;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.queries.allowed_templates.post
{
    public class Request
    {
        [JsonPropertyName("templateId")]
        public string TemplateId { get; set; } = string.Empty;
    }
}
