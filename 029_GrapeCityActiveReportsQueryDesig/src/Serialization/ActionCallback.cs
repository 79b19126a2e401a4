/*
 * Declares a callback that takes one ParserAction and returns nothing, so code can be handed a
 * method to run per action. The delegate holds no state of its own.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    using System.Linq.Expressions;
    using System.Reflection.Emit;
    using System.Resources;
    using System.Runtime.CompilerServices;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.Data;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.Data.SchemaModel;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Grammar;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Scanner;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals.WikiTerminals;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.ViewModels;
    using GrapeCity.ActiveReports.QueryDesigner.Properties;
    /// <summary>
    /// Any void method or lambda taking a ParserAction fits. Invoking a null instance throws
    /// NullReferenceException. Handlers combined with += run in the order they were added.
    /// </summary>
    internal delegate void ActionCallback(ParserAction action);
}
