/*
 * Describes one stored case through its identifiers, field lists, states, people and timestamps.
 * The lists here are List<T>, while the create request uses arrays. SecondaryField is a separate
 * class from the create namespace's class of the same name, though both hold the same three string
 * properties. customFields and assignee are typed object, so their contents are not given a fixed
 * shape.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.worldcheckone.@case.@get;

public class Response
{
    public string caseId { get; set; }
    public string name { get; set; }
    public List<string> providerTypes { get; set; }
    public List<object> customFields { get; set; }
    public List<SecondaryField> secondaryFields { get; set; }
    public string groupId { get; set; }
    public string entityType { get; set; }
    public string caseSystemId { get; set; }
    public string caseScreeningState { get; set; }
    public string lifecycleState { get; set; }
    public Creator creator { get; set; }
    public Modifier modifier { get; set; }
    public object assignee { get; set; }
    public DateTime creationDate { get; set; }
    public DateTime modificationDate { get; set; }
    public bool outstandingActions { get; set; }
}

public class SecondaryField
{
    public string typeId { get; set; }
    public string value { get; set; }
    /// <summary>
    /// Kept as a string rather than DateTime, unlike creationDate and modificationDate.
    /// </summary>
    public string dateTimeValue { get; set; }
}

/// <summary>
/// The user who created the case.
/// </summary>
public class Creator
{
    public string userId { get; set; }
    public string firstName { get; set; }
    public string lastName { get; set; }
    public string fullName { get; set; }
    public string email { get; set; }
    public string status { get; set; }
}

/// <summary>
/// The user who last changed the case; the same shape as the creator.
/// </summary>
public class Modifier : Creator
{
}
