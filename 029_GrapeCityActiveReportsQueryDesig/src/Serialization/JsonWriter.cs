/*
 * Writes objects as JSON text through serializers compiled from expression trees, cached per type.
 * GetTypeSerializer returns a cached delegate or builds one with CreateSerializer. For a type
 * implementing IEnumerable<T>, that delegate calls WriteArray with the element type. Otherwise it
 * writes '{', then each public instance property and field not marked JsonIgnore, ordered by name
 * and separated by commas, then '}'. Member values that are enums are converted to int. Simple
 * types go to the static Write overloads, and other types go to WriteArray.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Text;
using System.Linq;
using System.IO;
using System.Linq.Expressions;
using System.Reflection;

namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    #region EHXNE
    /// <summary>
    /// Serializes data to JSON.
    /// </summary>
    internal partial class JsonWriter
    {
        /// <summary>
        /// Maps each type to its compiled Action&lt;TextWriter, T&gt;, stored as Delegate and cast
        /// back in GetTypeSerializer.
        /// </summary>
        private readonly IDictionary<System.Type, Delegate> _serializers = new Dictionary<System.Type, Delegate>();
        private readonly IDictionary<System.Type, Action<TextWriter, object>> _objectSerializers = new Dictionary<System.Type, Action<TextWriter, object>>();

        private Action<TextWriter, TObject> GetTypeSerializer<TObject>()
        {
            var type = typeof(TObject);
            if (_serializers.TryGetValue(type, out var action))
            {
                return (Action<TextWriter, TObject>) action;
            }
            // The serializer is only built after a cache miss, so Add never sees a key that is
            // already present.
            var s = this.CreateSerializer<TObject>();
            _serializers.Add(type, s);
            return s;
        }

        /// <summary>
        /// A null string is written as the bare literal null; any other value is quoted and
        /// escaped.
        /// </summary>
        private static void Write(TextWriter writer, string value)
        {
            switch (value)
            {
                case null:
                    writer.Write("null");
                    return;
                default:
                    writer.Write('\"');
                    writer.Write(EscapeStringForJson(value));
                    break;
            }
            writer.Write('\"');
        }

        private static string EscapeStringForJson(string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return "";
            }
            var sb = new StringBuilder();
            int n = 0;
            while (n < s.Length)
            {
                char ch = s[n];
                switch (ch)
                {
                    case '"':
                    case '/':
                    case '\\':
                        sb.Append('\\');
                        sb.Append(ch);
                        break;
                    case '\b':
                        sb.Append(@"\b");
                        break;
                    case '\t':
                        sb.Append(@"\t");
                        break;
                    case '\n':
                        sb.Append(@"\n");
                        break;
                    case '\f':
                        sb.Append(@"\f");
                        break;
                    case '\r':
                        sb.Append(@"\r");
                        break;
                    default:
                        if (ch < ' ')
                        {
                            var t = @"\u" + ((int)ch).ToString(@"X4");
                            sb.Append(@"\u" + t.Substring(t.Length - 4));
                        }
                        else
                        {
                            sb.Append(ch);
                        }
                        break;
                }
                n++;
            }
            return sb.ToString();
        }

        private static void Write(TextWriter writer, Guid value)
        {
            writer.Write((char) 34);
            writer.Write(value.ToString());
            writer.Write('\"');
        }

        private static void Write(TextWriter writer, int value)
        {
            writer.Write(value);
        }

        private static void Write(TextWriter writer, bool value)
        {
            writer.Write(value ? "true" : "false");
        }

        /// <summary>
        /// Holds the parameter and variable expressions shared by every member expression within
        /// one CreateSerializer call.
        /// </summary>
        sealed class SerializerContext<T>
        {
            public ParameterExpression isFirst;
            public ParameterExpression writerParam;
            public JsonWriter Owner;
            public ParameterExpression objParam;

            /// <summary>
            /// Yields two expressions per member. The first writes a comma unless this is the first
            /// member, in which case it clears isFirst instead. The second writes the quoted member
            /// name, a colon and the value. Members A=1 and B=true give {"A":1,"B":true}. The
            /// member name is written as-is, without escaping.
            /// </summary>
            internal IEnumerable<System.Linq.Expressions.Expression> BuildMemberExpressions(MemberInfo member)
            {
                return new System.Linq.Expressions.Expression[] {
                    System.Linq.Expressions.Expression.IfThenElse(isFirst, System.Linq.Expressions.Expression.Assign(isFirst, System.Linq.Expressions.Expression.Constant(false)), JsonWriter.ExprCallWrite(writerParam, ",")), 
                    System.Linq.Expressions.Expression.Block(JsonWriter.ExprCallWrite(writerParam, "\"" + member.Name + "\"" + ":"), (System.Linq.Expressions.Expression)this.Owner.ExprWriteProperty(member, writerParam, objParam))
                };
            }
        }

        private Action<TextWriter, TObject> CreateSerializer<TObject>()
        {
            var context = new SerializerContext<TObject>();
            context.Owner = this;
            context.writerParam = Expression.Parameter(typeof(TextWriter), "writer");
            context.objParam = Expression.Parameter(typeof(TObject), "obj");
            var objType = typeof(TObject);
            // Finds an implemented IEnumerable<T> interface; its type argument selects which
            // WriteArray<T> the compiled delegate calls.
            var iEnumType = objType.GetInterfaces().FirstOrDefault(t => t.IsGenericType && t.GetGenericTypeDefinition() == typeof(IEnumerable<>));
            if (iEnumType != null)
            {
                var elemType = iEnumType.GetGenericArguments()[0];
                
                return Expression.Lambda<Action<TextWriter, TObject>>(Expression.Call(Expression.Constant(this), nameof(WriteArray), new Type[] { elemType }, context.writerParam, context.objParam), context.writerParam, context.objParam).Compile();

            }
            // isFirst is a local of the compiled block and is set to true right after '{' is
            // written, so separators restart for each object.
            context.isFirst = Expression.Variable(typeof(bool), "isFirst");
            const BindingFlags PublicInstance = BindingFlags.Instance | BindingFlags.Public;
            
            // Ordering by name makes the member order in the output independent of reflection
            // order.
            return Expression.Lambda<Action<TextWriter, TObject>>(Expression.Block(new[] { context.isFirst },
                new[] { ExprCallWrite(context.writerParam, "{"), Expression.Assign(context.isFirst, Expression.Constant(true)) }
                .Concat(objType.GetProperties(PublicInstance).OfType<MemberInfo>()
                    .Concat(objType.GetFields(PublicInstance)).Where(x => x.GetCustomAttribute<JsonIgnoreAttribute>() == null).OrderBy(x => x.Name).SelectMany(context.BuildMemberExpressions)
                ).Concat(new[]{ ExprCallWrite(context.writerParam, "}")})), context.writerParam, context.objParam).Compile();
        }

        /// <summary>
        /// TextWriter.Write(string), used by ExprCallWrite to emit literal text inside compiled
        /// serializers.
        /// </summary>
        private static readonly MethodInfo WriteString = typeof(TextWriter).GetMethod("Write", new Type[] { typeof(string) });



        /// <summary>
        /// Builds the expression that reads one property or field from obj and writes its value.
        /// Anything that is neither throws InvalidOperationException.
        /// </summary>
        private Expression ExprWriteProperty(MemberInfo member, Expression writer, Expression objParam)
        {
            PropertyInfo info = member as PropertyInfo;
            FieldInfo info2 = null;
            if (info == null)
            {
                info2 = member as FieldInfo;
                if (info2 == null)
                {
                    throw new InvalidOperationException();
                }
            }
            Expression propExpr;
            if (info != null)
                propExpr = Expression.Property(objParam, info);
            else
                propExpr = Expression.Field(objParam, info2);

            // Enums are converted to int, so they reach the Write(TextWriter, int) overload as
            // numbers.
            if (propExpr.Type.IsEnum)
                propExpr = Expression.Convert(propExpr, typeof(int));

            if (!IsObject(propExpr.Type))
            {
                // Expression.Call with the type and method name resolves the static Write overload
                // that matches the value's type when the tree is built.
                return Expression.Call(typeof (JsonWriter), nameof(Write), Type.EmptyTypes, writer, propExpr);
            }
            else
            {
                return Expression.Call(Expression.Constant(this), nameof(WriteArray), Type.EmptyTypes, writer, propExpr);
            }
           
           

        }

        private static System.Type[] Empty = new Type[0];
        private static Expression ExprCallWrite(Expression writer, string data) => Expression.Call(writer, WriteString, Expression.Constant(data));

        /// <summary>
        /// True for every type except int, bool, string, DateTime, Guid and enums.
        /// </summary>
        private static bool IsObject(Type type) =>
            !(type == typeof(int) || type == typeof(bool) || type == typeof(string) || type == typeof(DateTime) || type == typeof(Guid) || type.IsEnum);

        /// <summary>
        /// Writes '[', then the elements separated by commas, then ']'. The flag suppresses the
        /// comma before the first element. Null elements become null, and the others are passed to
        /// Serialize.
        /// </summary>
        private void WriteArray<T>(TextWriter writer, IEnumerable<T> arr)
        {
            writer.Write('[');
            bool flag = true;
            foreach (T obj2 in arr)
            {
                if (flag)
                {
                    flag = false;
                }
                else
                {
                    writer.Write(',');
                }
                if (obj2 == null)
                {
                    writer.Write("null");
                }
                else
                {

                    Serialize(writer, obj2);

                }
                
            }
            writer.Write(']');
        }
    }
    #endregion EHXNE
}
