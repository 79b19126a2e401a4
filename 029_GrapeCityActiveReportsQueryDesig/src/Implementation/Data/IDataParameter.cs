namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.Data
{
    using System;
    using System.Data;
    using System.Data.Common;

    /// <summary>
    /// The data query parameter.
    /// </summary>
    public interface IDataParameter
    {
        /// <summary>Gets or sets the name of the <see cref="T:System.Data.IDataParameter" />.</summary>
        /// <returns>The name of the <see cref="T:System.Data.IDataParameter" />. The default is an empty string.</returns>
        string ParameterName { get; set; }

        /// <summary>Gets or sets the value of the parameter.</summary>
        /// <returns>An <see cref="T:System.Object" /> that is the value of the parameter. The default value is null.</returns>
        object Value { get; set; }
    }
}
