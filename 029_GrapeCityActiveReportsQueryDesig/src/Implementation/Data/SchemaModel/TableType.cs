namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.Data.SchemaModel
{
    using System.Linq;

    /// <summary>
    /// Table type. 
    /// </summary>
    public enum TableType
    {
        /// <summary>
        /// General table.
        /// </summary>
        Table,

        /// <summary>
        /// Selection from table declared as view.
        /// </summary>
        View,
    }
}
