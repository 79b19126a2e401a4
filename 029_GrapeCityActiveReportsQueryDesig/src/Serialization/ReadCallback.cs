/*
 * Same parameters and return type as Stream.Read: buffer, offset, count.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    internal delegate int ReadCallback(byte[] buffer, int offset, int count);
}
