/*
 * Wraps a certificate handle from the Eric object and pairs it with a PIN in an encryption
 * parameter struct. The constructor opens the handle, HoleEigenschaften queries it, and Dispose
 * closes it once, so callers use Handle or VerschluesselungsParameter only in between.
 */
using System;
using mimevel.ericclient;

namespace mimevel.ericclient
{
    public class EricZertifikat : IDisposable
    {
        private Eric eric;
        private string pfad;
        private string pin;
        /// <summary>
        /// Holds the UTF-8 form of the PIN; its Utf8 value is what the parameter struct carries.
        /// </summary>
        private EricString utf8Pin = new EricString(null);
        private eric_verschluesselungs_parameter verschluesselung = new eric_verschluesselungs_parameter();
        private bool disposed = false;

        public string Pfad { get { return pfad; } }
        public string Pin { get { return pin; } }
        public uint Handle { get { return verschluesselung.zertfikatHandle; } }
        public eric_verschluesselungs_parameter VerschluesselungsParameter { get { return verschluesselung; } }

        public EricZertifikat(Eric eric, string pin, string pfad)
        {
            uint handle, fehlerhandle;
            Eric.PruefeFehler(
                eric.GetHandleToCertificate(out handle, out fehlerhandle, pfad),
                "EricGetHandleToCertificate (\"" + pfad + "\")");
            this.eric = eric;
            // The "_NULL" marker becomes an empty stored path and a null PIN; the handle request
            // above still got the unchanged pfad.
            this.pfad = pfad == "_NULL" ? "" : pfad;
            this.pin = pin == "_NULL" ? null : pin;
            if (this.pin != null)
            {
                utf8Pin.assign(this.pin);
            }
            verschluesselung.version = 3;
            verschluesselung.pin = utf8Pin.Utf8;
            verschluesselung.zertfikatHandle = handle;
        }

        public void Dispose()
        {
            if (!disposed)
            {
                disposed = true;
                // The disposed flag is set first, so repeated calls do nothing; the handle is
                // zeroed only when PruefeFehler returns true.
                if (verschluesselung.zertfikatHandle != 0 &&
                    Eric.PruefeFehler(
                        eric.CloseHandleToCertificate(verschluesselung.zertfikatHandle),
                        "EricCloseHandleToCertificate"))
                {
                    verschluesselung.zertfikatHandle = 0;
                }
            }
        }

        public string HoleEigenschaften()
        {
            string ausgabepuffer;
            // Passes the plain PIN string, not the UTF-8 copy.
            Eric.PruefeFehler(
                eric.HoleZertifikatEigenschaften(Handle, pin, out ausgabepuffer),
                "EricHoleZertifikatEigenschaften");
            return ausgabepuffer;
        }
    }
}
