/*
 * Describes a group's case template: its screening type, mandatory providers, name-transposition
 * option and each provider's secondary field definitions. The provider map nests three levels
 * deep: watchlist or passportCheck, then secondaryFieldsByEntity, then an individual array of
 * EntityField. Reaching one field therefore reads watchlist.secondaryFieldsByEntity.individual[i].
 */
namespace mimevel.apiclient.worldcheckone.@case.template.@get;

public class Response
{
    public string groupId { get; set; }
    public string groupScreeningType { get; set; }
    public object[] customFields { get; set; }
    public SecondaryFieldsByProvider secondaryFieldsByProvider { get; set; }
    public NameTransposition nameTransposition { get; set; }
    public string[] mandatoryProviderTypes { get; set; }
}

public class NameTransposition
{
    /// <summary>
    /// selected is a string here, while the audit event's ResultEventDetails holds it as a bool.
    /// </summary>
    public string selected { get; set; }
    public string type { get; set; }
    public bool available { get; set; }
}

public class SecondaryFieldsByProvider
{
    public SecondaryFieldsByEntity watchlist { get; set; }
    public SecondaryFieldsByEntity passportCheck { get; set; }
}

public class SecondaryFieldsByEntity
{
    public Individual secondaryFieldsByEntity { get; set; }
}

public class Individual
{
    public EntityField[] individual { get; set; }
}

public class EntityField
{
    public string typeId { get; set; }
    public string fieldValueType { get; set; }
    public string regExp { get; set; }
    public string fieldRequired { get; set; }
    public string label { get; set; }
}
