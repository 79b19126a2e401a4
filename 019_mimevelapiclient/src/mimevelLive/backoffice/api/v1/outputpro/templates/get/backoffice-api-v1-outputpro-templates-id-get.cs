/*
 * Maps the JSON of a template details response to classes through JsonPropertyName attributes with
 * camelCase keys. Response holds the template's id, name, a Settings object and its linked
 * queries. Settings holds display flags and one main document plus a list of sub-documents, whose
 * entries share one set of fields.
 */
using System.Text.Json.Serialization;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.templates.@get;

/// <summary>
/// Reference properties stay null when their key is absent from the JSON.
/// </summary>
public class Response
{
    [JsonPropertyName("id")]
    public string? Id { get; set; }
    [JsonPropertyName("name")]
    public string? Name { get; set; }
    [JsonPropertyName("settings")]
    public Settings? Settings { get; set; }
    [JsonPropertyName("linkedQueries")]
    public List<LinkedQuery>? LinkedQueries { get; set; }
}

/// <summary>
/// Bool flags left out of the JSON keep the default false, so a missing key reads the same as an
/// explicit false.
/// </summary>
public class Settings 
{
    [JsonPropertyName("displayName")]
    public string? DisplayName { get; set; }
    [JsonPropertyName("ignoreStationaryForResult")]
    public bool IgnoreStationaryForResult { get; set; }
    [JsonPropertyName("ignoreStationaryForArchive")]
    public bool IgnoreStationaryForArchive { get; set; }
    [JsonPropertyName("useParentDocStationary")]
    public bool UseParentDocStationary { get; set; }
    [JsonPropertyName("mainDocument")]
    public MainDocument? MainDocument { get; set; }
    [JsonPropertyName("subDocuments")]
    public List<SubDocument>? SubDocuments { get; set; }
}

/// <summary>
/// Has exactly the same properties and JSON names as SubDocument, but the two are separate types
/// and cannot be assigned to each other.
/// </summary>
public class MainDocument
{
    [JsonPropertyName("reportId")]
    public string? ReportId { get; set; }
    [JsonPropertyName("id")]
    public string? Id { get; set; }
    [JsonPropertyName("exclude")]
    public bool Exclude { get; set; }
    [JsonPropertyName("noArchiveEntry")]
    public bool NoArchiveEntry { get; set; }
    [JsonPropertyName("startNewArchiveEntry")]
    public bool StartNewArchiveEntry { get; set; }
    [JsonPropertyName("publish")]
    public bool Publish { get; set; }
    [JsonPropertyName("publishReturned")]
    public bool PublishReturned { get; set; }
    [JsonPropertyName("skipTOC")]
    public bool SkipTOC { get; set; }
    [JsonPropertyName("detailTable")]
    public string? DetailTable { get; set; }
    [JsonPropertyName("continueDetailDocument")]
    public bool ContinueDetailDocument { get; set; }
    [JsonPropertyName("code")]
    public string? Code { get; set; }
}

/// <summary>
/// An entry in Settings.SubDocuments; see MainDocument for the matching fields.
/// </summary>
public class SubDocument
{
    [JsonPropertyName("reportId")]
    public string? ReportId { get; set; }
    [JsonPropertyName("id")]
    public string? Id { get; set; }
    [JsonPropertyName("exclude")]
    public bool Exclude { get; set; }
    [JsonPropertyName("noArchiveEntry")]
    public bool NoArchiveEntry { get; set; }
    [JsonPropertyName("startNewArchiveEntry")]
    public bool StartNewArchiveEntry { get; set; }
    [JsonPropertyName("publish")]
    public bool Publish { get; set; }
    [JsonPropertyName("publishReturned")]
    public bool PublishReturned { get; set; }
    [JsonPropertyName("skipTOC")]
    public bool SkipTOC { get; set; }
    [JsonPropertyName("detailTable")]
    public string? DetailTable { get; set; }
    [JsonPropertyName("continueDetailDocument")]
    public bool ContinueDetailDocument { get; set; }
    [JsonPropertyName("code")]
    public string? Code { get; set; }
}

/// <summary>
/// A query this template is linked to, identified by QueryId.
/// </summary>
public class LinkedQuery
{
    [JsonPropertyName("queryId")]
    public string? QueryId { get; set; }
    [JsonPropertyName("name")]
    public string? Name { get; set; }
}
