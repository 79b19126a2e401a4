/*
 * Exposes the major part of the executing assembly's version number, read once when the class is
 * initialized.
 */
using System;
using System.Runtime.CompilerServices;

namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    #region EZQDJ
    internal static class VersionInfo
    {
        public static int MajorVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major;
    }
    #endregion EZQDJ
}
