/*
 * RunSample turns SampleArguments into a string result.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    using System.Drawing.Drawing2D;

    internal interface ISampleRunner
    {
        string RunSample(SampleArguments args);
    }
}
