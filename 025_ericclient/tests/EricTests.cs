/*
 * Checks how Eric.PruefeFehler maps result codes to true, false or an exception. Also checks that
 * HoleFehlerText gives an empty text for ERIC_OK on an instance that never initialised the
 * library.
 */
using System;
using Xunit;

namespace mimevel.ericclient.Tests
{
    public class EricTests
    {
        [Fact]
        public void ResultCodesPassNotesAndRaiseErrorsByName()
        {
            Assert.True(Eric.PruefeFehler((int)eric_fehlercode.ERIC_OK, "EricBearbeiteVorgang"));
            Assert.False(Eric.PruefeFehler((int)eric_fehlercode.ERIC_GLOBAL_HINWEISE, "EricBearbeiteVorgang"));
            var error = Assert.Throws<InvalidOperationException>(() => Eric.PruefeFehler((int)eric_fehlercode.ERIC_GLOBAL_PRUEF_FEHLER, "EricBearbeiteVorgang"));
            // The message is the context, the code's enum name, and the number in brackets.
            Assert.Equal("EricBearbeiteVorgang: ERIC_GLOBAL_PRUEF_FEHLER (610001002)", error.Message);
            // Passing false keeps the constructor from calling the library, and the ERIC_OK branch
            // returns before any library call.
            Assert.Equal("", new Eric("", "", false).HoleFehlerText((int)eric_fehlercode.ERIC_OK));
        }
    }
}
