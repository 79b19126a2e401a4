// Stand-in for the editor core's T-SQL parser: a token reader over the text and the statement rules a subclass builds on.
using System;
using System.Collections.Generic;
using System.Drawing;
using Veldevik.Common;

namespace Veldevik.Syntax.Parsers.Advanced
{
    public enum MsSqlLexerToken
    {
        tkNone,
        tkEof,
        tkIdent,
        tkNumber,
        tkString,
        tkVariable,
        tkDirective,
        tkComment,
        tkLParen,
        tkRParen,
        tkComma,
        tkSemi,
        tkEqual,
        tkDot,
        tkOperator,
        tkDeclare,
        tkSelect,
        tkUpdate,
        tkInsert,
        tkDelete,
        tkFrom,
        tkWhere,
        tkSet,
        tkExec,
        tkExecute,
    }

    /// <summary>Parses T-SQL into a tree of statement nodes; unknown statements become syntax errors on their nodes.</summary>
    public class MSSQLParser : SyntaxParser
    {
        private static readonly Dictionary<string, MsSqlLexerToken> keywords = new Dictionary<string, MsSqlLexerToken>(StringComparer.OrdinalIgnoreCase)
        {
            ["DECLARE"] = MsSqlLexerToken.tkDeclare, ["SELECT"] = MsSqlLexerToken.tkSelect, ["UPDATE"] = MsSqlLexerToken.tkUpdate,
            ["INSERT"] = MsSqlLexerToken.tkInsert, ["DELETE"] = MsSqlLexerToken.tkDelete, ["FROM"] = MsSqlLexerToken.tkFrom,
            ["WHERE"] = MsSqlLexerToken.tkWhere, ["SET"] = MsSqlLexerToken.tkSet, ["EXEC"] = MsSqlLexerToken.tkExec, ["EXECUTE"] = MsSqlLexerToken.tkExecute,
        };

        private int tokenStart;
        protected Point prevPosition;

        protected int Token { get; private set; }
        protected string TokenString { get; private set; } = string.Empty;
        protected Point TokenPosition { get; private set; }
        protected bool Eof => Token == (int)MsSqlLexerToken.tkEof;

        /// <summary>Reads the next token, comments included.</summary>
        protected void MoveNext()
        {
            prevPosition = PositionOf(currentPos);
            while (currentPos < source.Length && char.IsWhiteSpace(source[currentPos])) currentPos++;
            tokenStart = currentPos;
            TokenPosition = PositionOf(currentPos);
            if (currentPos >= source.Length)
            {
                Token = (int)MsSqlLexerToken.tkEof;
                TokenString = string.Empty;
                return;
            }
            char ch = source[currentPos];
            MsSqlLexerToken token;
            if (ch == '-' && currentPos + 1 < source.Length && source[currentPos + 1] == '-')
            {
                while (currentPos < source.Length && source[currentPos] != '\n') currentPos++;
                token = MsSqlLexerToken.tkComment;
            }
            else if (char.IsLetter(ch) || ch == '_' || ch == '@' || ch == '#' || ch == '[')
            {
                if (ch == '[')
                {
                    int end = source.IndexOf(']', currentPos);
                    currentPos = end < 0 ? source.Length : end + 1;
                }
                else
                {
                    currentPos++;
                    while (currentPos < source.Length && (char.IsLetterOrDigit(source[currentPos]) || source[currentPos] == '_' || source[currentPos] == '@' || source[currentPos] == '#')) currentPos++;
                }
                var word = source.Substring(tokenStart, currentPos - tokenStart);
                token = ch == '#' && word.Length > 1 && char.IsLetter(word[1]) && tokenStart == LineStart(tokenStart) ? MsSqlLexerToken.tkDirective
                    : ch == '@' ? MsSqlLexerToken.tkVariable
                    : keywords.TryGetValue(word, out var kw) ? kw : MsSqlLexerToken.tkIdent;
            }
            else if (char.IsDigit(ch))
            {
                while (currentPos < source.Length && (char.IsDigit(source[currentPos]) || source[currentPos] == '.')) currentPos++;
                token = MsSqlLexerToken.tkNumber;
            }
            else if (ch == '\'')
            {
                currentPos++;
                while (currentPos < source.Length && !(source[currentPos] == '\'' && (currentPos + 1 >= source.Length || source[currentPos + 1] != '\''))) currentPos += source[currentPos] == '\'' ? 2 : 1;
                currentPos = Math.Min(source.Length, currentPos + 1);
                token = MsSqlLexerToken.tkString;
            }
            else
            {
                currentPos++;
                token = ch == '(' ? MsSqlLexerToken.tkLParen : ch == ')' ? MsSqlLexerToken.tkRParen : ch == ',' ? MsSqlLexerToken.tkComma
                    : ch == ';' ? MsSqlLexerToken.tkSemi : ch == '=' ? MsSqlLexerToken.tkEqual : ch == '.' ? MsSqlLexerToken.tkDot : MsSqlLexerToken.tkOperator;
            }
            Token = (int)token;
            TokenString = source.Substring(tokenStart, currentPos - tokenStart);
        }

        private int LineStart(int index)
        {
            int i = index;
            while (i > 0 && source[i - 1] != '\n') i--;
            while (i < index && char.IsWhiteSpace(source[i])) i++;
            return i;
        }

        /// <summary>Reads the next token that is no comment.</summary>
        protected void NextValidToken()
        {
            do MoveNext(); while (Token == (int)MsSqlLexerToken.tkComment);
        }

        protected void AddNode(ISyntaxNode node) => SyntaxTree.Current.AddChild(node);

        protected ISyntaxNode CreateExpressionNode(Point position, string name, int nodeType, ISyntaxNode parent)
        {
            var node = new SyntaxNode(position, name, nodeType);
            (parent ?? SyntaxTree.Current).AddChild(node);
            return node;
        }

        /// <summary>Records an error at the current token on the node being parsed.</summary>
        protected void SyntaxError() => SyntaxError("Unexpected \"" + TokenString + "\"");

        protected void SyntaxError(string message)
            => SyntaxTree.Current.Errors.Add(new SyntaxError(TokenPosition, message, message, null) { Range = new Common.Range(TokenPosition, new Point(TokenPosition.X + TokenString.Length, TokenPosition.Y)) });

        /// <summary>Takes the token if it is the expected one; else records an error.</summary>
        protected bool Expected(MsSqlLexerToken token)
        {
            if (Token == (int)token)
            {
                NextValidToken();
                return true;
            }
            SyntaxError(token.ToString().Substring(2) + " expected");
            return false;
        }

        public override void ReparseText(bool useThread, int first, int last)
        {
            StartParsing(FileName, first, last);
            SyntaxTree.Clear();
            NextValidToken();
            ParseUnitBody();
            SyntaxTree.Root.Range = new Common.Range(Point.Empty, prevPosition);
            Notify(new SyntaxParserEventArgs(true, true, first, last));
        }

        protected virtual bool ParseUnitBody()
        {
            bool ok = true;
            while (!Eof)
            {
                if (Token == (int)MsSqlLexerToken.tkSemi) NextValidToken();
                else if (!ParseStatement()) ok = false;
            }
            return ok;
        }

        /// <summary>Reads one statement up to ';' or the next statement keyword, as a node named by its keyword.</summary>
        private bool ParseStatement()
        {
            var node = new SyntaxNode(TokenPosition, TokenString.ToUpperInvariant(), Token);
            AddNode(node);
            SyntaxTree.Push(node);
            try
            {
                int depth = 0;
                NextValidToken();
                while (!Eof && !(depth == 0 && (Token == (int)MsSqlLexerToken.tkSemi || IsStatementStart(Token))))
                {
                    if (Token == (int)MsSqlLexerToken.tkLParen) depth++;
                    else if (Token == (int)MsSqlLexerToken.tkRParen && --depth < 0) { SyntaxError(); depth = 0; }
                    NextValidToken();
                }
                if (depth > 0) SyntaxError(") expected");
            }
            finally
            {
                SyntaxTree.Pop();
            }
            node.Range = new Common.Range(node.Position, prevPosition);
            return !node.HasErrors;
        }

        private static bool IsStatementStart(int token)
            => token == (int)MsSqlLexerToken.tkSelect || token == (int)MsSqlLexerToken.tkUpdate || token == (int)MsSqlLexerToken.tkInsert
            || token == (int)MsSqlLexerToken.tkDelete || token == (int)MsSqlLexerToken.tkDeclare || token == (int)MsSqlLexerToken.tkExec
            || token == (int)MsSqlLexerToken.tkExecute || token == (int)MsSqlLexerToken.tkDirective;

        protected virtual bool ParseSelectQuery() => ParseStatement();

        protected virtual bool ParseDirective() => ParseStatement();

        protected virtual bool ParseExecProc() => ParseStatement();

        protected virtual bool ParseIdentifier(ref string name)
        {
            if (Token != (int)MsSqlLexerToken.tkIdent && Token != (int)MsSqlLexerToken.tkVariable)
            {
                SyntaxError("Identifier expected");
                return false;
            }
            name = TokenString;
            NextValidToken();
            return true;
        }

        /// <summary>Reads a type name with an optional (size) or (precision, scale).</summary>
        protected virtual bool ParseType(ref string typeName)
        {
            if (Token != (int)MsSqlLexerToken.tkIdent)
            {
                SyntaxError("Type expected");
                return false;
            }
            typeName = TokenString;
            NextValidToken();
            if (Token == (int)MsSqlLexerToken.tkLParen)
            {
                while (!Eof && Token != (int)MsSqlLexerToken.tkRParen)
                {
                    typeName += TokenString;
                    NextValidToken();
                }
                typeName += ")";
                return Expected(MsSqlLexerToken.tkRParen);
            }
            return true;
        }

        protected virtual bool ParsePrimaryExpression(ref ISyntaxNode node)
        {
            if (Token == (int)MsSqlLexerToken.tkLParen)
            {
                NextValidToken();
                bool ok = ParsePrimaryExpression(ref node);
                return Expected(MsSqlLexerToken.tkRParen) && ok;
            }
            if (Eof || Token == (int)MsSqlLexerToken.tkSemi || Token == (int)MsSqlLexerToken.tkRParen || Token == (int)MsSqlLexerToken.tkComma)
            {
                SyntaxError("Expression expected");
                return false;
            }
            node = new SyntaxNode(TokenPosition, TokenString, Token);
            NextValidToken();
            if (Token == (int)MsSqlLexerToken.tkLParen)
            {
                ISyntaxNode args = node;
                return ParseArgumentList(ref args);
            }
            return true;
        }

        protected virtual bool ParseExpressionList(ref ISyntaxNode node)
        {
            node = new SyntaxNode(TokenPosition, "ExpressionList", 0);
            bool ok = true;
            do
            {
                if (Token == (int)MsSqlLexerToken.tkComma) NextValidToken();
                ISyntaxNode item = null;
                if (!ParsePrimaryExpression(ref item)) ok = false;
                if (item != null) node.AddChild(item);
            }
            while (ok && Token == (int)MsSqlLexerToken.tkComma);
            return ok;
        }

        protected virtual bool ParseArgumentList(ref ISyntaxNode node)
        {
            bool ok = Expected(MsSqlLexerToken.tkLParen);
            if (ok && Token != (int)MsSqlLexerToken.tkRParen)
            {
                ISyntaxNode list = null;
                ok = ParseExpressionList(ref list);
                if (list != null) node.AddChild(list);
            }
            return Expected(MsSqlLexerToken.tkRParen) && ok;
        }
    }
}
