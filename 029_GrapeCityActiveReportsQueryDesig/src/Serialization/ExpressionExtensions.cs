using System;
using System.Collections.Generic;
using System.Linq;
using GrapeCity.ActiveReports.QueryDesigner.Implementation;
using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser;
using GrapeCity.ActiveReports.QueryDesigner.Implementation.ViewModels;

namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
	internal static class ExpressionExtensions
	{
		#region Static fields

		/// <summary>
		/// Lookup is by TotalKind member name, so each name must equal the SQL function name. Case
		/// is ignored, so count, Count and COUNT all match.
		/// </summary>
		private static readonly HashSet<string> AggregateFunctions = new HashSet<string>(
			new[] {
				TotalKind.Count, TotalKind.Avg, TotalKind.Sum, TotalKind.Min,
				TotalKind.Max, TotalKind.StDev, TotalKind.Var
			}
			.Select(x => x.ToString()), // a little hack
			StringComparer.OrdinalIgnoreCase
		);

		#endregion

		#region Public static methods

		/// <summary>
		/// Changes table alias from the old one to a new one
		/// </summary>
		/// <param name="expression">The expression containing an alias</param>
		/// <param name="oldAlias">The alias to be changed</param>
		/// <param name="newAlias">The new alias</param>
		/// <returns>The new expression with the new alias.</returns>
		public static SqlExpression ReplaceTableAlias(this SqlExpression expression, string oldAlias, string newAlias)
		{
			// Each branch returns the original node when no child changed, so untouched subtrees
			// are reused rather than rebuilt.
			switch (expression)
			{
				case null:
					return null;
				case UnaryExpression alias:
					var tExpr = ReplaceTableAlias(alias.Operand, oldAlias, newAlias);
					return tExpr != alias.Operand ? new UnaryExpression(expression.NodeType, tExpr, expression.IsBracketed) : alias;
				case BinaryExpression be:
					var left = ReplaceTableAlias(be.Left, oldAlias, newAlias);
					var right = ReplaceTableAlias(be.Right, oldAlias, newAlias);
					return left != be.Left || right != be.Right ? new BinaryExpression(expression.NodeType, left, right, expression.IsBracketed) : be;
				case RangeExpression te:
					var texp = ReplaceTableAlias(te.Expression, oldAlias, newAlias);
					var tfrom = ReplaceTableAlias(te.From, oldAlias, newAlias);
					var tto = ReplaceTableAlias(te.To, oldAlias, newAlias);
					return texp != te.Expression || tfrom != te.From || tto != te.To
						? new RangeExpression(expression.NodeType, texp, tfrom, tto, expression.IsBracketed)
						: te;
				case FunctionExpression function:
					var args = ReplaceTableAlias(function.Arguments, oldAlias, newAlias);
					return args != function.Arguments ? new FunctionExpression(function.FunctionName, args, expression.IsBracketed) : function;
				case ListExpression list:
					var newArr = list.Expressions.Select(e => e.ReplaceTableAlias(oldAlias, newAlias)).ToArray();
					return !list.Expressions
						.Zip(newArr, (e1, e2) => e1 == e2)
						.All(x => x)
						? new ListExpression(newArr, expression.IsBracketed)
						: list;
				// The last name part is the column, so the part before it is the table alias: [t1,
				// Name] with oldAlias t1 becomes [t2, Name]. This case is tried first and keeps
				// any other parts as they are.
				case ObjectNameExpression id when id.Name.Length > 1 && string.Equals(id.Name[id.Name.Length - 2], oldAlias, StringComparison.InvariantCultureIgnoreCase):
					var names = new string[id.Name.Length];
					id.Name.CopyTo(names, 0);
					names[names.Length - 2] = newAlias;
					return new ObjectNameExpression(names, expression.IsBracketed);
				// Matches an alias that itself contains dots by joining every part but the column:
				// [dbo, Orders, Id] matches oldAlias dbo.Orders. The new alias is escaped as one
				// identifier and the text is reparsed; the reassignment of newAlias only affects
				// this branch.
				case ObjectNameExpression id when string.Equals(string.Join(".", id.Name.Take(id.Name.Length - 1).ToArray()), oldAlias, StringComparison.InvariantCultureIgnoreCase):
					var escaped = new SqlEscaper(SqlDialect.MsSql);
					newAlias = escaped.EscapeId(newAlias);
					return SqlExpression.Parse(newAlias + "." + escaped.EscapeId(id.Name[id.Name.Length - 1]), SqlDialect.MsSql);
				// A column node stands for a wildcard with owner parts, rebuilt as alias.* below.
				// Its last owner part is the alias.
				case ColumnExpression id when id.Owner.Length != 0 && string.Equals(id.Owner[id.Owner.Length - 1], oldAlias, StringComparison.InvariantCultureIgnoreCase):
					var tableNames = new string[id.Owner.Length];
					id.Owner.CopyTo(tableNames, 0);
					tableNames[tableNames.Length - 1] = newAlias;
					return new ColumnExpression(tableNames, expression.IsBracketed);
				case ColumnExpression id when string.Equals(string.Join(".", id.Owner), oldAlias, StringComparison.InvariantCultureIgnoreCase):
					var dialect = new SqlEscaper(SqlDialect.MsSql);
					newAlias = dialect.EscapeId(newAlias);
					return SqlExpression.Parse(newAlias + ".*", SqlDialect.MsSql);
				default:
					return expression;
			}
		}

		/// <summary>
		/// Resolves the table name.
		/// </summary>
		/// <returns>The function expression splitted by '.'</returns>
		/// <param name="expression">The function expression to resolve table name</param>
		public static string[] ResolveTableName(this SqlExpression expression)
		{
			switch (expression)
			{
				case ObjectNameExpression id when id.Name.Length > 1:
					return id.Name.Take(id.Name.Length - 1).ToArray();
				case ColumnExpression id when id.Owner.Length != 0:
					return id.Owner;
				case BinaryExpression be:
					// The left side wins: in a.x = b.y the result is [a]. Only binary nodes are
					// searched, and null means no qualified name was found.
					return ResolveTableName(be.Left) ?? ResolveTableName(be.Right);
				default:
					return null;
			}
		}

		/// <summary>
		/// Determines whether this instance has aggregate the specified expression.
		/// </summary>
		/// <returns><c>true</c> if this instance has aggregate the specified expression; otherwise, <c>false</c>.</returns>
		/// <param name="expression">Expression.</param>
		public static bool HasAggregate(this SqlExpression expression)
		{
			var func = expression as FunctionExpression;
			if (func != null && AggregateFunctions.Contains(func.FunctionName))
			{
				return true;
			}
			// Searches the whole subtree, so SUM(x) + 1 is found too. A null expression yields no
			// children and gives false.
			return expression.GetChildren().Any(e => e.HasAggregate());
		}

		/// <summary>
		/// Gets children expressions.
		/// </summary>
		/// <returns>The children expressions.</returns>
		/// <param name="expression">This expression</param>
		public static IEnumerable<SqlExpression> GetChildren(this SqlExpression expression)
		{
			switch (expression)
			{
				case BinaryExpression binary:
					yield return binary.Left;
					yield return binary.Right;
					break;
				case FunctionExpression func:
					// Function arguments are returned as one node, not one per argument.
					yield return func.Arguments;
					break;
				case ListExpression list:
					foreach (var e in list.Expressions)
					{
						yield return e;
					}
					break;
				case RangeExpression ternary:
					yield return ternary.Expression;
					yield return ternary.From;
					yield return ternary.To;
					break;
				case UnaryExpression unary:
					yield return unary.Operand;
					break;
			}
		}

		/// <summary>
		/// Inverts the condition.
		/// </summary>
		/// <returns>The condition after inversion.</returns>
		/// <param name="expression">The condition expression.</param>
		public static SqlExpression InvertCondition(this SqlExpression expression)
		{
			switch (expression)
			{
				case null:
					throw new ArgumentNullException(nameof(expression));
				case UnaryExpression un when expression.NodeType == ExpressionType.IsNull:
					return new UnaryExpression(ExpressionType.IsNotNull, un.Operand);
				case UnaryExpression un when expression.NodeType == ExpressionType.IsNotNull:
					return new UnaryExpression(ExpressionType.IsNull, un.Operand);
				case UnaryExpression un when expression.NodeType == ExpressionType.Not:
					return un.Operand;
				// De Morgan: NOT (a AND b) becomes (NOT a) OR (NOT b). The sides are wrapped in
				// NOT rather than inverted themselves.
				case BinaryExpression be when expression.NodeType == ExpressionType.And:
					var andBinary = (BinaryExpression)expression;
					var andInvertedLeft = new UnaryExpression(ExpressionType.Not, andBinary.Left);
					var andInvertedRight = new UnaryExpression(ExpressionType.Not, andBinary.Right);
					return new BinaryExpression(ExpressionType.Or, andInvertedLeft, andInvertedRight);
				case BinaryExpression be when expression.NodeType == ExpressionType.Or:
					var orBinary = (BinaryExpression)expression;
					var orInvertedLeft = new UnaryExpression(ExpressionType.Not, orBinary.Left);
					var orInvertedRight = new UnaryExpression(ExpressionType.Not, orBinary.Right);
					return new BinaryExpression(ExpressionType.And, orInvertedLeft, orInvertedRight);
				case BinaryExpression be when expression.NodeType == ExpressionType.In:
					var inBinary = (BinaryExpression)expression;
					return new BinaryExpression(ExpressionType.NotIn, inBinary.Left, inBinary.Right);
				case BinaryExpression be when expression.NodeType == ExpressionType.NotIn:
					var notinBinary = (BinaryExpression)expression;
					return new BinaryExpression(ExpressionType.In, notinBinary.Left, notinBinary.Right);
				case BinaryExpression be when expression.NodeType == ExpressionType.Equal:
					var eqBinary = (BinaryExpression)expression;
					return new BinaryExpression(ExpressionType.NotEqual, eqBinary.Left, eqBinary.Right);
				case BinaryExpression be when expression.NodeType == ExpressionType.NotEqual:
					var neBinary = (BinaryExpression)expression;
					return new BinaryExpression(ExpressionType.Equal, neBinary.Left, neBinary.Right);
				// Strict and non-strict comparisons swap: a > b becomes a <= b.
				case BinaryExpression be when expression.NodeType == ExpressionType.GreaterThan:
					var gtBinary = (BinaryExpression)expression;
					return new BinaryExpression(ExpressionType.LessThanOrEqual, gtBinary.Left, gtBinary.Right);
				case BinaryExpression be when expression.NodeType == ExpressionType.LessThan:
					var ltBinary = (BinaryExpression)expression;
					return new BinaryExpression(ExpressionType.GreaterThanOrEqual, ltBinary.Left, ltBinary.Right);
				case BinaryExpression be when expression.NodeType == ExpressionType.LessThanOrEqual:
					var gteBinary = (BinaryExpression)expression;
					return new BinaryExpression(ExpressionType.GreaterThan, gteBinary.Left, gteBinary.Right);
				case BinaryExpression be when expression.NodeType == ExpressionType.GreaterThanOrEqual:
					var lteBinary = (BinaryExpression)expression;
					return new BinaryExpression(ExpressionType.LessThan, lteBinary.Left, lteBinary.Right);
				case BinaryExpression be when expression.NodeType == ExpressionType.Like:
					var likeBinary = (BinaryExpression)expression;
					return new BinaryExpression(ExpressionType.NotLike, likeBinary.Left, likeBinary.Right);
				case BinaryExpression be when expression.NodeType == ExpressionType.NotLike:
					var notlikeBinary = (BinaryExpression)expression;
					return new BinaryExpression(ExpressionType.Like, notlikeBinary.Left, notlikeBinary.Right);
				case RangeExpression te when expression.NodeType == ExpressionType.Between:
					var betweenTernary = (RangeExpression)expression;
					return new RangeExpression(ExpressionType.NotBetween, betweenTernary.Expression, betweenTernary.From, betweenTernary.To);
				case RangeExpression te when expression.NodeType == ExpressionType.NotBetween:
					var notBetweenTernary = (RangeExpression)expression;
					return new RangeExpression(ExpressionType.Between, notBetweenTernary.Expression, notBetweenTernary.From, notBetweenTernary.To);
				// Any other node type cannot be inverted and throws.
				default:
					throw new InvalidOperationException();
			}
		}

		/// <summary>
		/// Determines whether this instance has wildcard the specified e.
		/// </summary>
		/// <returns><c>true</c> if this instance has wildcard the specified e; otherwise, <c>false</c>.</returns>
		/// <param name="e">The expression to check.</param>
		public static bool HasWildcard(this SqlExpression e)
		{
			switch (e)
			{
				case ColumnExpression id:
					return true;
				case FunctionExpression fe when string.Equals(fe.FunctionName, "COUNT", StringComparison.OrdinalIgnoreCase):
					// Only COUNT with exactly one argument that is a wildcard counts; COUNT(id)
					// does not. Nested expressions are not searched.
					if (!(fe.Arguments is ListExpression el && el.Expressions.Count == 1 && el.Expressions[0] is ColumnExpression))
					{
						break;
					}
					return true;
			}
			return false;
		}

		/// <summary>
		/// Splits conditions like <c>x and y and z</c> into <c>array(x, y, z)</c>.
		/// </summary>
		/// <returns>The array of conditions.</returns>
		/// <param name="expr">The original condition.</param>
		public static SqlExpression[] SplitAnd(this SqlExpression expr)
		{
			return expr.SplitByType(ExpressionType.And);
		}

		/// <summary>
		/// Splits conditions like <c>x or y or z</c> into <c>array(x, y, z)</c>.
		/// </summary>
		/// <returns>The array of conditions.</returns>
		/// <param name="expr">The original condition.</param>
		public static SqlExpression[] SplitOr(this SqlExpression expr)
		{
			return expr.SplitByType(ExpressionType.Or);
		}

		private static SqlExpression[] SplitByType(this SqlExpression expr, ExpressionType type)
		{
			switch (expr)
			{
				// A one-element list is unwrapped and split too, so a list holding a AND b gives
				// [a, b].
				case ListExpression list when list.Expressions.Count == 1:
					return SplitByType(list.Expressions[0], type);
				case BinaryExpression bin when bin.NodeType == type:
					return SplitByType(bin.Left, type).Concat(SplitByType(bin.Right, type)).ToArray();
				default:
					// Nodes of another operator stay whole: a AND (b OR c) gives [a, b OR c]. A
					// null input gives a one-element array holding null.
					return new[] { expr };
			}
		}

		/// <summary>
		/// Joins the expressions in a single expression separated by operator.
		/// </summary>
		/// <returns>The joined expression.</returns>
		/// <param name="expressions">Expressions.</param>
		/// <param name="operation">Operation.</param>
		public static SqlExpression JoinWithOperator(this IEnumerable<SqlExpression> expressions, ExpressionType operation)
		{
			// Null entries are skipped; if none are left, the result is null.
			var list = expressions.Where(x => x != null).ToList();
			switch (list.Count)
			{
				case 0:
					return null;
				default:
					// Folds left, so [a, b, c] becomes (a op b) op c; splitting the result again
					// returns the same order.
					while (list.Count > 1)
					{
						list[0] = new BinaryExpression(operation, list[0], list[1]);
						list.RemoveAt(1);
					}
					break;
			}
			return list[0];
		}

		/// <summary>
		/// Merges an array of logical expressions and divides them by AND.
		/// </summary>
		/// <returns>The of expressions connected with AND operator.</returns>
		/// <param name="expressions">The array of Expressions.</param>
		public static SqlExpression And(this IEnumerable<SqlExpression> expressions) => expressions.JoinWithOperator(ExpressionType.And);

		/// <summary>
		/// Merges an array of logical expressions and divides them by OR.
		/// </summary>
		/// <returns>The of expressions connected by OR operator.</returns>
		/// <param name="expressions">The array of Expressions.</param>
		public static SqlExpression Or(this IEnumerable<SqlExpression> expressions) => expressions.JoinWithOperator(ExpressionType.Or);

		/// <summary>
		/// Getting first expressions before first we meet the operator.
		/// </summary>
		/// <param name="condition">The expression.</param>
		/// <param name="exprOperator">The expressions operator.</param>
		/// <returns>The first expression before first we meet the operator.</returns>
		public static IEnumerable<SqlExpression> Decomposite(this SqlExpression condition, ExpressionType[] exprOperator)
		{
			// Unlike SplitByType this accepts several operators and does not unwrap lists. Results
			// come lazily, left to right.
			if (condition is BinaryExpression b && exprOperator.Contains(b.NodeType))
			{
				foreach (var e in Decomposite(b.Left, exprOperator)) yield return e;
				foreach (var e in Decomposite(b.Right, exprOperator)) yield return e;
			}
			else
			{
				yield return condition;
			}
		}

		/// <summary>
		/// First arg - warning: Expression will reduce
		/// </summary>
		/// <param name="root">Root.</param>
		/// <param name="predicate">Predicate.</param>
		public static SqlExpression Remove(this SqlExpression root, Func<SqlExpression, bool> predicate)
		{
			// A node the predicate matches is dropped with its whole subtree. If the root itself
			// matches, the result is null.
			if (predicate(root))
			{
				return null;
			}
			// Only binary nodes are searched; unary, function, list and range nodes are kept or
			// dropped whole.
			if (root is BinaryExpression b)
			{
				var r = b.Right.Remove(predicate);
				var l = b.Left.Remove(predicate);
				// When one side is dropped, the binary node collapses to the surviving side and
				// its operator disappears: removing b from a AND b gives a. When both sides go,
				// null is returned.
				if (r != null && l != null)
				{
					return b;
				}
				return l ?? r;
			}
			return root;
		}
		#endregion
	}
}
