using System;
using ericapi;

namespace mimevel.ericclient
{
    /// <summary>
    /// One session of the ERiC library: initialised with the plug-in and log folders, ended by Beende.
    /// </summary>
    public class Eric
    {
        private bool initialisiert;

        /// <param name="initialisieren">Initialises the library at once; otherwise no call reaches it.</param>
        public Eric(string pluginPfad, string logPfad, bool initialisieren)
        {
            if (initialisieren)
                initialisiert = PruefeFehler(EricApi.EricInitialisiere(pluginPfad, logPfad), "EricInitialisiere");
        }

        /// <summary>
        /// True for ERIC_OK, false for ERIC_GLOBAL_HINWEISE (notes only); any other code throws, naming the call.
        /// </summary>
        public static bool PruefeFehler(int fehlerkode, string kontext)
        {
            if (fehlerkode == (int)eric_fehlercode.ERIC_OK)
                return true;
            if (fehlerkode == (int)eric_fehlercode.ERIC_GLOBAL_HINWEISE)
                return false;
            throw new InvalidOperationException(kontext + ": " + (eric_fehlercode)fehlerkode + " (" + fehlerkode + ")");
        }

        public int GetHandleToCertificate(out uint handle, out uint infoPinSupport, string pfad)
        {
            return EricApi.EricGetHandleToCertificate(out handle, out infoPinSupport, pfad);
        }

        public int CloseHandleToCertificate(uint handle)
        {
            return EricApi.EricCloseHandleToCertificate(handle);
        }

        public int HoleZertifikatEigenschaften(uint handle, string pin, out string eigenschaften)
        {
            return EricApi.EricHoleZertifikatEigenschaften(handle, pin, out eigenschaften);
        }

        /// <summary>
        /// Empty for ERIC_OK, so callers can treat any text as an error; the code's name when the library has no text.
        /// </summary>
        public string HoleFehlerText(int fehlerkode)
        {
            string text;
            if (fehlerkode == (int)eric_fehlercode.ERIC_OK)
                return "";
            if (EricApi.EricHoleFehlerText(fehlerkode, out text) != (int)eric_fehlercode.ERIC_OK || string.IsNullOrEmpty(text))
                text = ((eric_fehlercode)fehlerkode).ToString();
            return text;
        }

        public void Beende()
        {
            if (initialisiert)
            {
                initialisiert = false;
                PruefeFehler(EricApi.EricBeende(), "EricBeende");
            }
        }
    }
}
