/*
 * Typed wrapper for the "timestamp" contract kind, built from an address or an existing contract.
 */
using mimevel.apiclient;

namespace mimevel.crypto
{
    class mimevelTimestampLoggerContract : clSmartContract
    {
        public mimevelTimestampLoggerContract(clWalletOffline access, string strAddress) : base(access, "timestamp", strAddress, null) { }
        public mimevelTimestampLoggerContract(clSmartContract contract) : base(contract) { }
    }
}
