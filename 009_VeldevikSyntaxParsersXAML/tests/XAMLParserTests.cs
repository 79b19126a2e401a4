/*
 * Tests XAML completion against a small type, Gauge, registered in the parser's repository. The
 * completion lists after a space inside an element tag and after an opening bracket are compared
 * by member name.
 */
using System;
using System.Drawing;
using System.Linq;
using Veldevik.Editor.TextSource;
using Veldevik.Syntax.CodeCompletion;
using Veldevik.Syntax.Parsers.XAML;
using Xunit;

/// <summary>
/// Has exactly one int property, one string property and one event; the first test expects exactly
/// these three names, so any member added here changes its result.
/// </summary>
public class Gauge
{
    public int Value { get; set; }

    public string Caption { get; set; }

    public event EventHandler Changed;
}

public class XAMLParserTests
{
    /// <summary>
    /// Completes at the end of the second line (index 1), that is, right after the typed key char;
    /// the reparse runs before completion so the registered type is known.
    /// </summary>
    private static string[] Complete(string text, char keyChar)
    {
        var parser = new XAMLParser();
        parser.Strings = new StringList { Text = text };
        // Registers Gauge's members so that "<Gauge" resolves to a known element with properties
        // and an event.
        parser.Repository.AddTypeInfoFromType(typeof(Gauge));
        parser.ReparseText();
        var line = parser.Strings[1];
        var position = new Point(line.Length, 1);
        var e = new CodeCompletionArgs();
        e.Init(parser.GetCompletionType(keyChar), position);
        e.KeyChar = keyChar;

        parser.CodeCompletion(line, null, position, e);

        var members = Assert.IsAssignableFrom<IListMembers>(e.Provider);
        return Enumerable.Range(0, members.Count).Select(i => ((IListMember)members[i]).Name).ToArray();
    }

    [Fact]
    public void ListsTheMembersOfAnElementAfterASpace()
    {
        var names = Complete("<Grid>\n  <Gauge \n</Grid>", ' ');

        // The names are sorted before comparing, so only the set matters; the event is listed next
        // to the two properties.
        Assert.Equal(new[] { "Caption", "Changed", "Value" }, names.OrderBy(x => x).ToArray());
    }

    [Fact]
    public void ListsElementTypesAfterAnOpeningBracket()
    {
        var names = Complete("<Grid>\n  <\n</Grid>", '<');

        Assert.Contains("Gauge", names);
        // After "<" element type names are offered, not the properties of a type.
        Assert.DoesNotContain("Value", names);
    }
}
