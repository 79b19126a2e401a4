/*
 * Kinds of query expression node: unary and logical operators, set membership, arithmetic,
 * comparison, pattern matching, ranges, then leaf forms such as literals, names and parameters.
 * Values count from 0 in declaration order.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation
{
    using System;
    using System.Runtime.Versioning;

    // expressions
    internal enum ExpressionType
    {
        IsNull,
        IsNotNull,
        Not,
        UnaryMinus,
        And,
        Or,

        In,
        NotIn,

        Plus,
        Minus,
        Multiple,
        Divide,
        Remainder,

        Equal,
        NotEqual,
        GreaterThan,
        LessThan,
        LessThanOrEqual,
        GreaterThanOrEqual,

        Like,
        NotLike,

        Between,
        NotBetween,

        Function,
        Literal,
        QualifiedName,
        Parameter,
        Tuple,
        Wildcard,
        RemainderLiteral
    }
}
