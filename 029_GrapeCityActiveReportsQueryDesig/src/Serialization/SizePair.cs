/*
 * Mutable value type holding integer width and height; both default to zero.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    using System.Runtime.Versioning;

    internal struct SizePair
    {
        public int Width, Height;
    }
}
