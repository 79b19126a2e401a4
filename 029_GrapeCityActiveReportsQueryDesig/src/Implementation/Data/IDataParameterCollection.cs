namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.Data
{
    using System.Collections;
    using System.Data;

    /// <summary>
    /// Collection of parameters for data query execution.
    /// </summary>
    public interface IDataParameterCollection : IEnumerable
    {
        /// <summary>
        /// Adds a parameter to the collection.
        /// </summary>
        /// <param name="parameter">The parameter to add.</param>
        int Add(IDataParameter parameter);
    }
}
