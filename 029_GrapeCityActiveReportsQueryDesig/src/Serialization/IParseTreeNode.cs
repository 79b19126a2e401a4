namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    using System.Runtime.ConstrainedExecution;
    using System.Runtime.Versioning;
    internal interface IParseTreeNode
    {
        /// <summary>
        /// Children are yielded as a non-generic IEnumerable, so callers must cast each node.
        /// </summary>
        int Position
        {
            get;
        }

        /// <summary>
        /// Gets an enumerator that yields the Childs in the node
        /// </summary>
        System.Collections.IEnumerable GetChildNodes();
    }
}
