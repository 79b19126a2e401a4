/*
 * One named argument of a ToolCall; value is typed as object, so callers must check its runtime
 * type.
 */
namespace mimevel.apiclient.mimevelLlm.models;

public class ToolArgument
{
    
    public string? name { get; set; }

    public object? value { get; set; }
}
