// Stand-in for WalletConnectSharp (WalletConnect v1), which no registry serves. The v1 bridge
// servers are gone, so a session makes its pairing URI but never gets an account from a wallet app.
using System;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Nethereum.Hex.HexConvertors.Extensions;
using Nethereum.Web3;
using WalletConnectSharp.Core.Events;
using WalletConnectSharp.Core.Models;
using WalletConnectSharp.Core.Network;

namespace WalletConnectSharp.Core
{
    public class WalletConnectSession
    {
        private const string DefaultBridge = "https://bridge.walletconnect.org";

        public WalletConnectSession(ClientMeta clientMeta, string bridgeUrl = null, ITransport transport = null, ICipher cipher = null, int chainId = 1, EventDelegator eventDelegator = null)
        {
            ChainId = chainId;
            Bridge = bridgeUrl ?? DefaultBridge;
            var random = RandomNumberGenerator.Create();
            var topic = new byte[16];
            Key = new byte[32];
            random.GetBytes(topic);
            random.GetBytes(Key);
            HandshakeTopic = new Guid(topic).ToString();
        }

        public WalletConnectSession(SavedSession savedSession, ITransport transport = null, ICipher cipher = null, EventDelegator eventDelegator = null)
            : this(savedSession.DappMeta, savedSession.BridgeURL, transport, cipher, savedSession.ChainID, eventDelegator)
        {
            Accounts = savedSession.Accounts;
        }

        public int ChainId { get; }
        public string Bridge { get; }
        public string HandshakeTopic { get; }
        public byte[] Key { get; }
        public string[] Accounts { get; protected set; }
        public bool Connected => Accounts != null && Accounts.Length > 0;

        /// <summary>The pairing URI that a wallet app scans: topic, protocol version 1, bridge and key.</summary>
        public string URI => "wc:" + HandshakeTopic + "@1?bridge=" + Uri.EscapeDataString(Bridge) + "&key=" + Key.ToHex();

        /// <summary>Waits for a wallet app over the bridge; with no bridge to reach, no account arrives.</summary>
        public Task Connect() => Task.FromResult(Accounts);
    }
}

namespace WalletConnectSharp.Core.Events
{
    public class EventDelegator { }
}

namespace WalletConnectSharp.Core.Models
{
    public class ClientMeta
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public string[] Icons { get; set; }
        public string URL { get; set; }
    }

    public class SavedSession
    {
        public ClientMeta DappMeta { get; set; }
        public string BridgeURL { get; set; }
        public int ChainID { get; set; }
        public string[] Accounts { get; set; }
    }
}

namespace WalletConnectSharp.Core.Network
{
    public interface ITransport { }

    public interface ICipher { }

    public class TransportFactory
    {
        public static TransportFactory Instance { get; } = new TransportFactory();

        private Func<EventDelegator, ITransport> defaultTransport;

        public void RegisterDefaultTransport(Func<EventDelegator, ITransport> builder) => defaultTransport = builder;
    }
}

namespace WalletConnectSharp.Desktop.Network
{
    public class WebsocketTransport : ITransport
    {
        public WebsocketTransport(EventDelegator eventDelegator) { }
    }
}

namespace WalletConnectSharp.NEthereum
{
    using WalletConnectSharp.Core;

    public static class WalletConnectNEthereumExtensions
    {
        /// <summary>A Web3 on the given node, for the session's account.</summary>
        public static Web3 BuildWeb3(this WalletConnectSession session, Uri rpcEndpoint, AuthenticationHeaderValue authHeader)
            => new Web3(rpcEndpoint.ToString(), null, authHeader);

        public static Web3 AsWalletAccount(this Web3 web3, bool legacy) => web3;
    }
}
