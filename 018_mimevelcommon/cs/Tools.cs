using System;
using mimevel.interfaces;

namespace mimevel.common.csharp
{
    /// <summary>
    /// Host services for the C# parts; mimevel.common.Globals.Init hands in the site.
    /// </summary>
    public static class Tools
    {
        private static IServiceProvider site;

        public static void InitSite(IServiceProvider serviceProvider)
        {
            site = serviceProvider;
        }

        /// <summary>Shows the message through the host's IMimevelUIServices.</summary>
        public static void ShowError(string message)
        {
            ((IMimevelUIServices)site.GetService(typeof(IMimevelUIServices))).ShowError(message);
        }
    }
}
