/*
 * Marker attribute; members that carry it are left out of the object serializers that JsonWriter
 * builds.
 */
using System;
using System.Runtime.CompilerServices;

namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    #region EFCIH
    internal class JsonIgnoreAttribute : Attribute
    {
    }
    #endregion EFCIH
}
