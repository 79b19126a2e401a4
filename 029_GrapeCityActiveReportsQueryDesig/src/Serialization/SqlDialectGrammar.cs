/*
 * Builds a parser grammar on the embedded Irony library for the SQL dialect passed in. The grammar
 * covers a list of statements and a separate expression root. The constructor declares terminals
 * and non-terminals, then wires their rules. The select statement rule itself comes from the
 * dialect, which is called after the named public non-terminals and key term exist. Operator
 * precedence, punctuation and transient marks then shape how conflicts are resolved and what the
 * parse tree keeps. The Get methods let code outside the constructor look up those registered
 * symbols by name.
 */
#nullable disable
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    using System.Collections.Generic;
    using System.Linq;

    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser;

    using StringOptions = GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals.StringOptions;
    using TermFlags = GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Grammar.TermFlags;

    /// <summary>
    /// Custom grammar.
    /// </summary>
    internal class SqlDialectGrammar : GrammarBase
    {
        /// <summary>
        /// Registry filled by CreatePublicKeyTerm and searched by GetPublicKeyTerm.
        /// </summary>
        private List<Terminal> KeyTermList;
        /// <summary>
        /// Registry filled by CreatePublicNonTerminal and searched by GetPublicNonTerminal.
        /// </summary>
        private List<NonTerminal> NonTerminalList;

        /// <summary>
        /// Ctor.
        /// </summary>
        /// <param name="dialect"><see cref="SqlDialect"/>.</param>
        public SqlDialectGrammar(SqlDialect dialect) : base(false)
        {
            // Both lists must be created before the CreatePublic calls below, which append to
            // them.
            this.KeyTermList = new List<Terminal>();
            this.NonTerminalList = new List<NonTerminal>();
            // Assigned early because the string literal, the extended identifier, the select rule
            // and the parameter rule all read the dialect.
            this.SqlDialect = dialect;
            // These nine are registered by name, so the dialect's SelectStatementRule can fetch
            // them with GetPublicNonTerminal even though they are only locals here. Their rules
            // are assigned further down, which is fine because Irony resolves rules only when the
            // grammar is built.
            var targetClauseOpt = this.CreatePublicNonTerminal(ResourceStrings.atr(15701));
            var selectRestrictionOpt = this.CreatePublicNonTerminal(ResourceStrings.atr(15716));
            var selectList = this.CreatePublicNonTerminal(ResourceStrings.atr(15728));
            var keywordIdClauseOpt = this.CreatePublicNonTerminal(ResourceStrings.atr(15736));
            var fromClauseOpt = this.CreatePublicNonTerminal(ResourceStrings.atr(15750));
            var groupClauseOpt = this.CreatePublicNonTerminal(ResourceStrings.atr(15774));
            var havingClauseOpt = this.CreatePublicNonTerminal(ResourceStrings.atr(15789));
            var orderClauseOpt = this.CreatePublicNonTerminal(ResourceStrings.atr(15805));
            var whereClauseOpt = this.CreatePublicNonTerminal(ResourceStrings.atr(15825));
            // The result is not kept locally; it is reachable only through GetPublicKeyTerm.
            this.CreatePublicKeyTerm(ResourceStrings.atr(15845));
            var blockComment = new CommentTerminal(ResourceStrings.atr(15864), ResourceStrings.atr(15369), new string[] { ResourceStrings.atr(15378) });
            var lineComment = new CommentTerminal(ResourceStrings.atr(15381), ResourceStrings.atr(15394), new string[] { ResourceStrings.atr(15397), ResourceStrings.atr(15399) });
            // Terminals in NonGrammarTerminals are scanned but never appear in any rule, so
            // comments may occur between any two tokens.
            this.NonGrammarTerminals.Add(blockComment);
            this.NonGrammarTerminals.Add(lineComment);
            var simpleIdentifier = new IdentifierTerminal(ResourceStrings.atr(15402));
            // Which constructor overload is used depends on the dialect's identifier escape
            // characters. When they contain the tested value, the overload without the extra
            // string argument is used; otherwise that value is passed as an additional argument.
            // Either way, doubled quotes are allowed inside the literal.
            var stringLiteral = dialect.IdEscapeChars.Contains(ResourceStrings.atr(15409)) ? new StringLiteralTerminal(ResourceStrings.atr(15411), ResourceStrings.atr(15418), StringOptions.AllowsDoubledQuote) : new StringLiteralTerminal(ResourceStrings.atr(15411), ResourceStrings.atr(15418), ResourceStrings.atr(15409), StringOptions.AllowsDoubledQuote);
            // The identifier terminal is built from the same escape characters, so it and the
            // string literal are both derived from one dialect setting.
            var extIdentifier = SqlTerminalFactory.CreateSqlExtIdentifier(this, ResourceStrings.atr(15420), dialect.IdEscapeChars);
            var comma = this.ToTerm(ResourceStrings.atr(15430));
            var dot = this.ToTerm(ResourceStrings.atr(15459));
            var trailingSuffix = this.ToTerm(ResourceStrings.atr(15461));
            var notKeyword = this.ToTerm(ResourceStrings.atr(15489));
            var modifierKeyword = this.ToTerm(ResourceStrings.atr(15533));
            var trailingKeyword = this.ToTerm(ResourceStrings.atr(16163));
            var onKeyword = this.ToTerm(ResourceStrings.atr(16220));
            var trailingOption = this.ToTerm(ResourceStrings.atr(16223));
            var idClauseKeyword = this.ToTerm(ResourceStrings.atr(16231));
            var fromKeyword = this.ToTerm(ResourceStrings.atr(16247));
            var asKeyword = this.ToTerm(ResourceStrings.atr(16252));
            var firstAggregateName = this.ToTerm(ResourceStrings.atr(16255));
            var byKeyword = this.ToTerm(ResourceStrings.atr(16280));
            var targetKeyword = this.ToTerm(ResourceStrings.atr(16283));
            var id = new NonTerminal(ResourceStrings.atr(16311));
            var idList = new NonTerminal(ResourceStrings.atr(16314));
            var idListPar = new NonTerminal(ResourceStrings.atr(16321));
            var modifierOpt = new NonTerminal(ResourceStrings.atr(16331));
            var orderList = new NonTerminal(ResourceStrings.atr(16341));
            var orderMember = new NonTerminal(ResourceStrings.atr(16353));
            var orderDirectionOpt = new NonTerminal(ResourceStrings.atr(15882));
            var trailingClauseOpt = new NonTerminal(ResourceStrings.atr(15894));
            var expression = new NonTerminal(ResourceStrings.atr(15908));
            var expressionList = new NonTerminal(ResourceStrings.atr(15919));
            var columnItemList = new NonTerminal(ResourceStrings.atr(15936));
            var columnItem = new NonTerminal(ResourceStrings.atr(15951));
            var columnSource = new NonTerminal(ResourceStrings.atr(15962));
            var asOpt = new NonTerminal(ResourceStrings.atr(15975));
            var aliasOpt = new NonTerminal(ResourceStrings.atr(15981));
            var aggregate = new NonTerminal(ResourceStrings.atr(15990));
            var aggregateArgument = new NonTerminal(ResourceStrings.atr(16000));
            var aggregateName = new NonTerminal(ResourceStrings.atr(16013));
            var tuple = new NonTerminal(ResourceStrings.atr(16027));
            var term = new NonTerminal(ResourceStrings.atr(16085));
            var parameter = new NonTerminal(ResourceStrings.atr(16090));
            var unaryExpression = new NonTerminal(ResourceStrings.atr(16100));
            var unaryOperator = new NonTerminal(ResourceStrings.atr(16109));
            var binaryExpression = new NonTerminal(ResourceStrings.atr(16123));
            var binaryOperator = new NonTerminal(ResourceStrings.atr(12549));
            var betweenExpression = new NonTerminal(ResourceStrings.atr(12555));
            var parSelectStatement = new NonTerminal(ResourceStrings.atr(12567));
            var functionCall = new NonTerminal(ResourceStrings.atr(12581));
            var statementLine = new NonTerminal(ResourceStrings.atr(12589));
            var semicolonOpt = new NonTerminal(ResourceStrings.atr(12598));
            var statementList = new NonTerminal(ResourceStrings.atr(12606));
            var selectOrExpressionList = new NonTerminal(ResourceStrings.atr(12617));
            var inExpression = new NonTerminal(ResourceStrings.atr(12625));
            var joinChainOpt = new NonTerminal(ResourceStrings.atr(12632));
            var tableSource = new NonTerminal(ResourceStrings.atr(12647));
            var joinItem = new NonTerminal(ResourceStrings.atr(12666));
            var joinKind = new NonTerminal(ResourceStrings.atr(12678));
            var outerOpt = new NonTerminal(ResourceStrings.atr(12694));
            var joinChain = new NonTerminal(ResourceStrings.atr(12710));
            var qualifiedStar = new NonTerminal(ResourceStrings.atr(12723));
            var parExpression = new NonTerminal(ResourceStrings.atr(12746));
            // A second start symbol for parsing a lone expression. It accepts an expression, a
            // qualified star, or the same bare token that columnSource and aggregateArgument also
            // allow.
            this.ExpressionRoot = new NonTerminal(ResourceStrings.atr(12767)) { Rule = expression | qualifiedStar | ResourceStrings.atr(12793) };
            var selectStatement = new NonTerminal(ResourceStrings.atr(12296));
            // This runs after all public symbols are registered; a dialect asking for a name that
            // was not registered here gets an ArgumentException from the Get methods.
            selectStatement.Rule = this.SqlDialect.SelectStatementRule(this);
            // The input must hold one or more statement lines, each a statement with an optional
            // terminator.
            this.Root = statementList;
            var statement = new NonTerminal(ResourceStrings.atr(12309));
            statement.Rule = selectStatement;
            statementLine.Rule = statement + semicolonOpt;
            semicolonOpt.Rule = Empty | ResourceStrings.atr(12316);
            // MakePlusRule without a delimiter means one or more items placed side by side.
            statementList.Rule = this.MakePlusRule(statementList, statementLine);
            // A dotted chain of one or more extended identifiers, for example three parts joined
            // by two dot tokens.
            id.Rule = this.MakePlusRule(id, dot, extIdentifier);
            idListPar.Rule = ResourceStrings.atr(12318) + idList + ResourceStrings.atr(12320);
            idList.Rule = this.MakePlusRule(idList, comma, id);
            modifierOpt.Rule = Empty | modifierKeyword;
            orderList.Rule = this.MakePlusRule(orderList, comma, orderMember);
            orderMember.Rule = expression + orderDirectionOpt;
            orderDirectionOpt.Rule = Empty | ResourceStrings.atr(12322) | ResourceStrings.atr(12326);
            // Either empty, or the trailing keyword followed by one of three tails; two of those
            // tails end with the same suffix token.
            trailingClauseOpt.Rule = Empty | trailingKeyword + trailingOption | trailingKeyword + ResourceStrings.atr(12347) + trailingSuffix | trailingKeyword + ResourceStrings.atr(12364) + trailingSuffix;
            var joinConditionOpt = new NonTerminal(ResourceStrings.atr(12373));
            joinConditionOpt.Rule = Empty | onKeyword + expression;
            var crossJoinKind = new NonTerminal(ResourceStrings.atr(12392));
            crossJoinKind.Rule = ResourceStrings.atr(12402) + outerOpt + ResourceStrings.atr(12411);
            joinChainOpt.Rule = Empty | joinChain;
            joinChain.Rule = this.MakePlusRule(joinChain, joinItem);
            // The first join kinds must be followed by the on keyword and a condition, while
            // crossJoinKind makes the condition optional through joinConditionOpt.
            joinItem.Rule = joinKind + tableSource + onKeyword + expression | crossJoinKind + tableSource + joinConditionOpt;
            tableSource.Rule = id + aliasOpt;
            // The first alternative is wrapped in ToTerm because C# cannot apply | to two plain
            // strings; once one operand is a grammar term, the remaining strings convert
            // implicitly. The same applies to binaryOperator.
            joinKind.Rule = this.ToTerm(ResourceStrings.atr(12411)) | this.ToTerm(ResourceStrings.atr(12416)) + ResourceStrings.atr(12411) | ResourceStrings.atr(12424) + outerOpt + ResourceStrings.atr(12411) | ResourceStrings.atr(12429) + outerOpt + ResourceStrings.atr(12411) | ResourceStrings.atr(12439) + outerOpt + ResourceStrings.atr(12411);
            outerOpt.Rule = Empty | ResourceStrings.atr(12448);
            // One table source, then zero or more joins.
            fromClauseOpt.Rule = Empty | fromKeyword + tableSource + joinChainOpt;
            targetClauseOpt.Rule = Empty | targetKeyword + simpleIdentifier;
            qualifiedStar.Rule = id + dot + ResourceStrings.atr(12793);
            selectRestrictionOpt.Rule = Empty | ResourceStrings.atr(12454) | ResourceStrings.atr(12461);
            selectList.Rule = columnItemList;
            columnItemList.Rule = this.MakePlusRule(columnItemList, comma, columnItem);
            columnItem.Rule = columnSource + aliasOpt;
            aliasOpt.Rule = Empty | asOpt + id;
            asOpt.Rule = Empty | asKeyword;
            // Both the bare token and qualifiedStar (id, dot, that token) are allowed as column
            // sources.
            columnSource.Rule = aggregate | id | parameter | qualifiedStar | parExpression | ResourceStrings.atr(12793);
            aggregate.Rule = aggregateName + ResourceStrings.atr(12318) + aggregateArgument + ResourceStrings.atr(12320);
            aggregateArgument.Rule = expression | ResourceStrings.atr(12793);
            aggregateName.Rule = firstAggregateName | ResourceStrings.atr(12477) | ResourceStrings.atr(12481) | ResourceStrings.atr(12489) | ResourceStrings.atr(12493) | ResourceStrings.atr(12497) | ResourceStrings.atr(13086);
            keywordIdClauseOpt.Rule = Empty | idClauseKeyword + id;
            whereClauseOpt.Rule = Empty | ResourceStrings.atr(13093) + expression;
            groupClauseOpt.Rule = Empty | ResourceStrings.atr(13101) + byKeyword + expressionList;
            havingClauseOpt.Rule = Empty | ResourceStrings.atr(13109) + expression;
            orderClauseOpt.Rule = Empty | ResourceStrings.atr(13116) + byKeyword + orderList;
            // With unnamed parameters only the parameter character is matched; otherwise it must
            // be followed directly by an extended identifier.
            parameter.Rule = this.SqlDialect.UnnamedParameters ? this.SqlDialect.ParameterChar : this.SqlDialect.ParameterChar + extIdentifier;
            var postfixExpression = new NonTerminal(ResourceStrings.atr(13124));
            var firstPostfixOperator = this.ToTerm(ResourceStrings.atr(13135));
            var secondPostfixOperator = this.ToTerm(ResourceStrings.atr(13143));
            postfixExpression.Rule = term + firstPostfixOperator | term + secondPostfixOperator;
            expressionList.Rule = this.MakePlusRule(expressionList, comma, expression);
            // Many alternatives overlap, for example binaryExpression and inExpression both start
            // with an expression. These conflicts are settled by the precedences registered below
            // and by marking expression transient.
            expression.Rule = postfixExpression | parameter | term | unaryExpression | binaryExpression | betweenExpression | parExpression | inExpression | aggregate;
            term.Rule = id | stringLiteral | simpleIdentifier | functionCall | parSelectStatement;
            tuple.Rule = ResourceStrings.atr(12318) + expressionList + ResourceStrings.atr(12320);
            parSelectStatement.Rule = ResourceStrings.atr(12318) + selectStatement + ResourceStrings.atr(12320);
            parExpression.Rule = ResourceStrings.atr(12318) + expression + ResourceStrings.atr(12320);
            unaryExpression.Rule = unaryOperator + expression;
            unaryOperator.Rule = notKeyword | ResourceStrings.atr(13164) | ResourceStrings.atr(13166) | ResourceStrings.atr(13170);
            // This rule is ambiguous on its own; for example, with two operators of different
            // levels, the registered precedence decides which pair groups first.
            binaryExpression.Rule = expression + binaryOperator + expression;
            binaryOperator.Rule = this.ToTerm(ResourceStrings.atr(13164)) | ResourceStrings.atr(13166) | ResourceStrings.atr(12793) | ResourceStrings.atr(13180) | ResourceStrings.atr(13182) | ResourceStrings.atr(13184) | ResourceStrings.atr(13186) | ResourceStrings.atr(13188) | ResourceStrings.atr(13190) | ResourceStrings.atr(13193) | ResourceStrings.atr(13196) | ResourceStrings.atr(13199) | ResourceStrings.atr(13204) | ResourceStrings.atr(13208) | ResourceStrings.atr(13211) | notKeyword + ResourceStrings.atr(13211) | ResourceStrings.atr(13266);
            var betweenOperand = new NonTerminal(ResourceStrings.atr(13270));
            // Operands are limited to non-binary forms because the token separating the two bounds
            // also appears in binaryOperator. An unrestricted expression operand would let that
            // token be read as a binary operator.
            betweenOperand.Rule = parameter | term | parExpression;
            betweenExpression.Rule = betweenOperand + ResourceStrings.atr(13278) + betweenOperand + ResourceStrings.atr(13204) + betweenOperand | betweenOperand + ResourceStrings.atr(13286) + betweenOperand + ResourceStrings.atr(13204) + betweenOperand;
            // Three forms: a name with arguments, a name with empty parentheses, and parenthesised
            // arguments without a name.
            functionCall.Rule = id + ResourceStrings.atr(12318) + expressionList + ResourceStrings.atr(12320) | id + ResourceStrings.atr(12318) + Empty + ResourceStrings.atr(12320) | Empty + ResourceStrings.atr(12318) + expressionList + ResourceStrings.atr(12320);
            selectOrExpressionList.Rule = selectStatement | expressionList;
            // Either form takes a parenthesised expression list; the second puts the not keyword
            // before the list keyword.
            inExpression.Rule = expression + ResourceStrings.atr(13300) + ResourceStrings.atr(12318) + expressionList + ResourceStrings.atr(12320) | expression + notKeyword + ResourceStrings.atr(13300) + ResourceStrings.atr(12318) + expressionList + ResourceStrings.atr(12320);
            // In Irony a larger number binds more tightly, so operators at level 10 group before
            // those at 9. Level 4 binds loosest.
            this.RegisterOperators(10, new string[] { ResourceStrings.atr(12793), ResourceStrings.atr(13180), ResourceStrings.atr(13182), ResourceStrings.atr(13266) });
            this.RegisterOperators(9, new string[] { ResourceStrings.atr(13164), ResourceStrings.atr(13166) });
            this.RegisterOperators(8, new string[] { ResourceStrings.atr(13184), ResourceStrings.atr(13186), ResourceStrings.atr(13188), ResourceStrings.atr(13190), ResourceStrings.atr(13193), ResourceStrings.atr(13196), ResourceStrings.atr(13199), ResourceStrings.atr(12811), ResourceStrings.atr(12814), ResourceStrings.atr(13211), ResourceStrings.atr(13300) });
            this.RegisterOperators(7, new string[] { ResourceStrings.atr(12817), ResourceStrings.atr(12833), ResourceStrings.atr(12835) });
            // The not keyword is registered by its term object rather than by text, so the
            // precedence is attached to the same term used in unaryOperator and binaryOperator.
            this.RegisterOperators(6, new BnfExpression[] { notKeyword });
            this.RegisterOperators(5, new string[] { ResourceStrings.atr(13204) });
            this.RegisterOperators(4, new string[] { ResourceStrings.atr(13208) });

            // Punctuation tokens are dropped from the parse tree, so list and call nodes keep only
            // their meaningful children.
            this.MarkPunctuation(new string[] { ResourceStrings.atr(15430), ResourceStrings.atr(12318), ResourceStrings.atr(12320) });

            // These optional nodes carry no content worth keeping and are dropped as well.
            this.MarkPunctuation(new BnfExpression[] { asOpt, semicolonOpt });
            // A transient node is replaced in the tree by its child. An expression node, for
            // instance, shows up directly as binaryExpression or inExpression.
            this.MarkTransient(new NonTerminal[] { statement, term, asOpt, aliasOpt, statementLine, expression, unaryOperator, tuple });

            // The operators are wrapped in the binaryOperator non-terminal, which has no
            // precedence of its own. This flag makes it take the precedence of the operator token
            // it matched; without it, binaryExpression conflicts could not use the levels
            // registered above.
            binaryOperator.SetFlag(TermFlags.InheritPrecedence);
        }

        /// <summary>
        /// The SQL dialect the grammar is built for.
        /// </summary>
        public SqlDialect SqlDialect { get; private set; }

        /// <summary>
        /// Expression parser root.
        /// </summary>
        public NonTerminal ExpressionRoot { get; protected set; }

        /// <summary>
        /// Uses ToTerm, so asking twice for the same text returns the same terminal, but each call
        /// adds another list entry.
        /// </summary>
        internal Terminal CreatePublicKeyTerm(string name)
        {
            var keyTerm = this.ToTerm(name);
            this.KeyTermList.Add(keyTerm);
            return keyTerm;
        }

        /// <summary>
        /// Adds the new node to the registry; names are not checked for duplicates.
        /// </summary>
        internal NonTerminal CreatePublicNonTerminal(string name)
        {
            var nt = new NonTerminal(name);
            this.NonTerminalList.Add(nt);
            return nt;
        }

        internal Terminal GetPublicKeyTerm(string name)
        {
            // Linear search by Name; with duplicate names the first registered entry wins.
            var keyTerm = this.KeyTermList.FirstOrDefault(kt => kt.Name == name);
            if (keyTerm == null)
            {
                // An unknown name is an error rather than a null result, so callers never need a
                // null check.
                throw new System.ArgumentException(string.Format(ResourceStrings.atr(12908), name));
            }

            return keyTerm;
        }

        internal NonTerminal GetPublicNonTerminal(string name)
        {
            // Same lookup rule as GetPublicKeyTerm: first match by Name, and an ArgumentException
            // naming the missing entry when none matches.
            var nonTerminal = this.NonTerminalList.FirstOrDefault(kt => kt.Name == name);
            if (nonTerminal == null)
            {
                throw new System.ArgumentException(string.Format(ResourceStrings.atr(12945), name));
            }

            return nonTerminal;
        }
    }
}
