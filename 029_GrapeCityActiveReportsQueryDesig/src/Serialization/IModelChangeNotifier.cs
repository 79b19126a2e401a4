/*
 * Exposes one parameterless ModelChanged event for subscribers to observe.
 */
using System;

namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    internal interface IModelChangeNotifier
    {
        event Action ModelChanged;
    }
}
