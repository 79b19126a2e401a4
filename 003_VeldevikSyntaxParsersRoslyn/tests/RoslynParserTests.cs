/*
 * Runs the C# and Visual Basic parsers on small in-memory sources. The three tests cover member
 * completion after a dot, block outlining after a forced reparse, and reporting a syntax error
 * with its line and compiler code.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Veldevik.Common;
using Veldevik.Editor.TextSource;
using Veldevik.Syntax;
using Veldevik.Syntax.CodeCompletion;
using Veldevik.Syntax.Parsers.Roslyn;
using Xunit;

public class RoslynParserTests
{
    [Fact]
    public void ListsMembersOfAStringAfterADotInCSharp()
    {
        var parser = new CsParser { FileName = "A.cs" };
        parser.Strings = new StringList { Text = "class A\n{\n    void M() { string s = \"\"; s. }\n}" };
        var line = parser.Strings[2];
        // X is the column and Y the zero-based line. "s." is found at column 30 of the third line,
        // so X is 32, just after the dot.
        var position = new Point(line.IndexOf("s.") + 2, 2);
        var e = new CodeCompletionArgs();
        e.Init(parser.GetCompletionType('.'), position);
        e.KeyChar = '.';
        // The assertions read e.Provider as soon as CodeCompletion returns, with no awaiting in
        // between.
        e.AllowAsync = false;
        e.NeedReparse = true;

        parser.CodeCompletion(line, null, position, e);

        var members = Assert.IsAssignableFrom<IListMembers>(e.Provider);
        var names = Enumerable.Range(0, members.Count).Select(i => ((IListMember)members[i]).Name).ToArray();
        Assert.True(e.NeedShow);
        Assert.Contains("Length", names);
        Assert.Contains("Substring", names);
    }

    [Fact]
    public async Task OutlinesTheBlocksOfAVisualBasicSource()
    {
        var parser = new VbParser { FileName = "A.vb" };
        parser.Strings = new StringList { Text = "Class A\n    Sub M()\n        Dim s As String = \"\"\n    End Sub\nEnd Class" };

        await parser.ForceReparseTextAsync(true, CancellationToken.None);

        var ranges = new List<IRange>();
        parser.Outline(ranges);
        Assert.Equal(new[] { (0, 4), (1, 3) }, ranges.Select(r => (r.StartPoint.Y, r.EndPoint.Y)).ToArray());
    }

    [Fact]
    public async Task ReportsASyntaxErrorAtItsLine()
    {
        var parser = new CsParser { FileName = "B.cs" };
        // The |= adds syntax error reporting and keeps the parser's other options.
        parser.Options |= SyntaxOptions.SyntaxErrors;
        parser.Strings = new StringList { Text = "class B\n{\n    void M() { int x = ; }\n}" };

        await parser.ForceReparseTextAsync(true, CancellationToken.None);

        var errors = new List<ISyntaxError>();
        parser.GetSyntaxErrors(errors);
        var error = Assert.Single(errors, x => x.ErrorType == SyntaxErrorType.Error);
        Assert.Equal(2, error.Range.StartPoint.Y);
        Assert.Equal("CS1525", error.ErrorCode);
    }
}
