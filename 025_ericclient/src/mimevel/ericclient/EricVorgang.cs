using System;
using System.IO;
using ericapi;

namespace mimevel.ericclient
{
    /// <summary>
    /// One filing: the data set read from a file or a string, then validated, or validated, sent and printed.
    /// </summary>
    public class EricVorgang : IDisposable
    {
        private Eric eric;
        private string datenpuffer;

        public EricVorgang(Eric eric)
        {
            this.eric = eric;
        }

        public void LeseDatensatz(string pfad)
        {
            datenpuffer = File.ReadAllText(pfad);
        }

        public void LeseXML(string xml)
        {
            datenpuffer = xml;
        }

        /// <summary>
        /// Validates the data set, sends it when senden is set, and prints it to pdfName when one is given;
        /// returns the library's result code.
        /// </summary>
        public int Bearbeite(string datenartVersion, EricZertifikat zertifikat, ref string rueckgabe, ref string serverantwort,
            bool senden, object transferHandle, bool vorschau, string pdfName)
        {
            var flags = eric_bearbeitung_flag.ERIC_VALIDIERE;
            if (senden)
                flags |= eric_bearbeitung_flag.ERIC_SENDE;
            if (!string.IsNullOrEmpty(pdfName))
                flags |= eric_bearbeitung_flag.ERIC_DRUCKE;
            return EricApi.EricBearbeiteVorgang(datenpuffer, datenartVersion, (uint)flags, pdfName, vorschau,
                zertifikat.Handle, zertifikat.VerschluesselungsParameter.pin, out rueckgabe, out serverantwort);
        }

        public int Validiere(EricZertifikat zertifikat, string datenartVersion, ref string rueckgabe)
        {
            string serverantwort = null;
            return Bearbeite(datenartVersion, zertifikat, ref rueckgabe, ref serverantwort, false, null, false, null);
        }

        public void Dispose()
        {
            datenpuffer = null;
            eric = null;
        }
    }
}
