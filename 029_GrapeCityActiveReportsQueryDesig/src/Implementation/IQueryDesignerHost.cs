namespace GrapeCity.ActiveReports.QueryDesigner.Implementation
{
    using System.Drawing.Drawing2D;
    using System.Runtime.InteropServices;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.Data;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.Data.SchemaModel;

    /// <summary>
    /// Provides the set of the actions for interaction with data and database. It is used to obtain object schema and execute query.
    /// </summary>
    public interface IQueryDesignerHost
    {
        /// <summary>
        /// Gets the schema object model. Throws exceptions in case of problems.
        /// </summary>
        DataSchema Schema { get; }

        /// <summary>
        /// Executes the specified query and returns the data table.
        /// </summary>
        /// <param name="query">The query text.</param>
        /// <param name="parameters">The parameter collection.</param>
        /// <param name="previewLimit">The maximal number of rows to fetch.</param>
        /// <returns>Returns the data contained in DataTable. In the case of errors returns error message in the Error property of the DataTable.</returns>
        DataTable ExecuteQuery(string query, IDataParameter[] parameters, int previewLimit);

        /// <summary>
        /// Checks query for syntax and semantic errors.
        /// </summary>
        /// <param name="query">The query text.</param>
        /// <param name="parameters">The available query parameters.</param>
        /// <returns>Returns the list of errors or null if the query is valid.</returns>
        string ValidateQuery(string query, IDataParameter[] parameters);
    }
}
