/*
 * Body for creating a case, with its group, entity type, providers, case id, name and two field
 * arrays. CustomField derives from SecondaryField with no additions, so both hold typeId, value
 * and dateTimeValue strings. The update request in put reuses this whole shape.
 */
namespace mimevel.apiclient.worldcheckone.@case.post
{
    public class Request
    {
        public string groupId { get; set; }
        public string entityType { get; set; }
        public string[] providerTypes { get; set; }
        public string caseId { get; set; }
        public string name { get; set; }
        public SecondaryField[] secondaryFields { get; set; }
        public CustomField[] customFields { get; set; }
    }

    public class SecondaryField
    {
        public string typeId { get; set; }
        public string dateTimeValue { get; set; }
        public string value { get; set; }
    }

    public class CustomField : SecondaryField
    {
    }
}
