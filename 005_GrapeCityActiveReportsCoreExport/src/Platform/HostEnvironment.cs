/*
 * Reports the host as Azure only when both the WEBSITE_INSTANCE_ID and AZURE_FUNCTIONS_ENVIRONMENT
 * environment variables are set to non-empty values.
 */
using System;
using System.Runtime.CompilerServices;
using GrapeCity.Documents.Imaging.Windows;

namespace GrapeCity.ActiveReports.Core.Export.Tiff.Section.Platform
{
    internal static class HostEnvironment
    {
        public static bool IsAzure => !string.IsNullOrEmpty(Environment.GetEnvironmentVariable("WEBSITE_INSTANCE_ID")) &&
                                      !string.IsNullOrEmpty(Environment.GetEnvironmentVariable("AZURE_FUNCTIONS_ENVIRONMENT"));
    }
}
