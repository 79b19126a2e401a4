// Stand-in for the native ELSTER ERiC library (ericapi) and the tax office's server, which can't be had here.
// It validates nothing and sends nothing: every call answers the library's code for a function that is not
// available, ERIC_GLOBAL_FUNKTION_NICHT_UNTERSTUETZT (610001863), and returns empty buffers and handles.
namespace ericapi
{
    public static class EricApi
    {
        private const int ERIC_GLOBAL_FUNKTION_NICHT_UNTERSTUETZT = 610001863;

        public static int EricInitialisiere(string pluginPfad, string logPfad) => ERIC_GLOBAL_FUNKTION_NICHT_UNTERSTUETZT;

        public static int EricBeende() => ERIC_GLOBAL_FUNKTION_NICHT_UNTERSTUETZT;

        public static int EricGetHandleToCertificate(out uint hToken, out uint iInfoPinSupport, string pathToKeystore)
        {
            hToken = 0;
            iInfoPinSupport = 0;
            return ERIC_GLOBAL_FUNKTION_NICHT_UNTERSTUETZT;
        }

        public static int EricCloseHandleToCertificate(uint hToken) => ERIC_GLOBAL_FUNKTION_NICHT_UNTERSTUETZT;

        public static int EricHoleZertifikatEigenschaften(uint hToken, string pin, out string rueckgabeXml)
        {
            rueckgabeXml = "";
            return ERIC_GLOBAL_FUNKTION_NICHT_UNTERSTUETZT;
        }

        public static int EricHoleFehlerText(int fehlerkode, out string rueckgabe)
        {
            rueckgabe = "";
            return ERIC_GLOBAL_FUNKTION_NICHT_UNTERSTUETZT;
        }

        public static int EricBearbeiteVorgang(string datenpuffer, string datenartVersion, uint bearbeitungsFlags, string pdfName, bool vorschau,
            uint zertifikatHandle, System.IntPtr pin, out string rueckgabeXml, out string serverantwortXml)
        {
            rueckgabeXml = "";
            serverantwortXml = "";
            return ERIC_GLOBAL_FUNKTION_NICHT_UNTERSTUETZT;
        }
    }
}
