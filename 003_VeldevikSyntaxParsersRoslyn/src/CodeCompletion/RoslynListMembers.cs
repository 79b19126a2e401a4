using Veldevik.Syntax.CodeCompletion;

namespace Veldevik.Syntax.Parsers.Roslyn.CodeCompletion
{
    /// <summary>
    /// Represents list member for Roslyn.
    /// </summary>
    public class RoslynListMembers : ListMembers
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RoslynListMembers"/> class.
        /// </summary>
        public RoslynListMembers()
        {
        }
    }
}
