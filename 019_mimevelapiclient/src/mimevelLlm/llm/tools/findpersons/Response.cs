/*
 * Deserialized reply of FindPersons, holding Person records and a list of domain strings.
 */
using mimevel.apiclient.mimevelLlm.models;

namespace mimevel.apiclient.mimevelLlm.llm.tools.findpersons;

public class Response
{
    
    public List<Person>? persons { get; set; }

    public List<string>? domains { get; set; }
}
