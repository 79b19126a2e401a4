using GrapeCity.ActiveReports.QueryDesigner.Implementation.Data;
using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser;
using System.Collections.Generic;

namespace GrapeCity.ActiveReports.QueryDesigner.Implementation
{
    /// <summary>
    /// Provides methods for convert query parameters from one format to another depending on the dialect.
    /// </summary>
    public interface IParametersConverter
    {
        /// <summary>
        /// Converts ActiveReports syntax parameters to corresponding syntax for concrete database connector.
        /// </summary>
        /// <param name="query">The query text.</param>
        /// <param name="dialect">The SQL dialect.</param>
        string ConvertToSqlDialect(string query, SqlDialect dialect);

        /// <summary>
        /// Converts database connector syntax parameters to ActiveReports syntax.
        /// </summary>
        /// <param name="sql">The SQL text.</param>
        /// <param name="parameters">The available query parameters.</param>
        /// <param name="dialect">The SQL dialect.</param>
        string ConvertFromSqlDialect(string sql, IEnumerable<QueryParameterInfo> parameters, SqlDialect dialect);
    }
}
