/*
 * License tiers: None, two trial levels, then two full levels.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Licensing
{
    using System.Runtime.Versioning;

    internal enum LicenseLevel
    {
        None,

        StandardTrial,
        ProfessionalTrial,

        Standard,
        Professional
    }
}
