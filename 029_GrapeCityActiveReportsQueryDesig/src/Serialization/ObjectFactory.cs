/*
 * Parameterless delegate that returns an object, so creation can be deferred.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    internal delegate object ObjectFactory();
}
