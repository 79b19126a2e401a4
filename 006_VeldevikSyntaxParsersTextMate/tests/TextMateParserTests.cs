using Veldevik.Syntax;
using Veldevik.Syntax.Parsers.TextMate;
using Xunit;

public class TextMateParserTests
{
    [Fact]
    public void ColoursALineOfTheCSharpGrammar()
    {
        var parser = new TextMateParser { FileName = "Program.cs" };
        var line = "int x = 1; // note";
        var colorData = new StringItemInfo[line.Length];

        parser.ParseText(0, 0, line, ref colorData);

        // Colour data holds the style index plus one; a keyword and a comment get different styles.
        var keyword = parser.Scheme.Styles[colorData[0].Data - 1];
        var comment = parser.Scheme.Styles[colorData[line.IndexOf("note")].Data - 1];
        Assert.NotEqual(keyword.ForeColor, comment.ForeColor);
        Assert.Equal(colorData[0].Data, colorData[2].Data);
    }
}
