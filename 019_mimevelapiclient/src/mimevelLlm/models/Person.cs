/*
 * A person record in FindPersons results: role, gender, first and last name, and mail, all
 * optional strings.
 */
namespace mimevel.apiclient.mimevelLlm.models;

public class Person
{
    public string? role { get; set; }
    
    public string? gender { get; set; }
    
    public string? firstname { get; set; }
    
    public string? lastname { get; set; }
    
    public string? mail { get; set; }
    
    
}
