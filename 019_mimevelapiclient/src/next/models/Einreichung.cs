/*
 * Describes one submission record from the NExt einreichung endpoints. NExtClient's
 * GetEinreichungen, GetEinreichungByCorrelationId and GetEinreichungByBusinessKey each return an
 * array of its einreichung.get.Response subclass.
 */
using System;

namespace mimevel.apiclient.next.models
{
    public class Einreichung
    {
        public Einreichung() { }
        
        public class businessKey 
        {
            public string auftragId { get; set; }
        }

        /// <summary>
        /// NExtClient.Upload returns the Location response header as a correlation ID, and
        /// GetEinreichungByCorrelationId sends such a value as the correlationId query parameter.
        /// </summary>
        public string correlationId { get; set; }
        /// <summary>
        /// Declared as int, so a size above int.MaxValue bytes (about 2 GB) does not fit.
        /// </summary>
        public int dateiGroesseByte { get; set; }
        public bool hatWebUiGenutzt { get; set; }
        public class nutzerBusinessKey 
        {
            public string userId  { get; set; }
        }
        public string dateiname { get; set; }
        /// <summary>
        /// DateTime is non-nullable, so a new instance holds DateTime.MinValue here until it is
        /// set.
        /// </summary>
        public DateTime einreichungsZeitpunkt { get; set; }
        public class fachthemaBusinessKey 
        {
			public string fKey { get; set; }
        }
        public string fachthemaAllgBeschreibung { get; set; }
        public class arbeitsgebietBusinessKey 
        {
			public string arbeitsgebietKey { get; set; }
        }
        public string arbeitsgebietAllgBeschreibung { get; set; }
        public string dateiart { get; set; }
        public string fileLocation { get; set; }
        public class techEinreicherUnternehmenBusinessKey 
        {
			public string nextId { get; set; }
        }
        public DateTime zustellungEventDatum { get; set; }
        public bool readyForZustellung { get; set; }
        public string lastExecStatusSubTypForMainTyp { get; set; }
    }
}
