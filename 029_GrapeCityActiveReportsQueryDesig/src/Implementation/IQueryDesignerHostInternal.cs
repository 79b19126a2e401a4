using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser;

namespace GrapeCity.ActiveReports.QueryDesigner.Implementation
{
    /// <summary>
    /// Provides the set of the actions for interaction with data and database. It is used to obtain object schema and execute query.
    /// </summary>
    public interface IQueryDesignerHostInternal : IQueryDesignerHost
    {
        /// <summary>
        /// Gets the query syntax dialect
        /// </summary>
        SqlDialect Dialect { get; }

        /// <summary>
        /// Gets the parameter converter for use with specific database connector.
        /// </summary>
        IParametersConverter ParametersConverter { get; }
    }
}
