/*
 * Subclasses the WalletConnect# session so that first use of the class registers a desktop
 * websocket transport. Both constructors pass their arguments unchanged to the base session: one
 * starts a new pairing, the other resumes a saved session.
 */
namespace mimevel.crypto.WalletConnectSharp.NEthereum.Account
{
	using global::WalletConnectSharp.Core;
	using global::WalletConnectSharp.Core.Events;
	using global::WalletConnectSharp.Core.Models;
	using global::WalletConnectSharp.Core.Network;
	using global::WalletConnectSharp.Desktop.Network;

	public class WalletConnect : WalletConnectSession
	{
		/// <summary>
		/// Runs once, before the first instance is created, so any session built through this class
		/// finds the transport registered.
		/// </summary>
		static WalletConnect()
		{
			//We need to register default Desktop implementation of ITransport
			//for WalletConnect# to work.
			TransportFactory.Instance.RegisterDefaultTransport((eventDelegator) => new WebsocketTransport(eventDelegator));
		}

		public WalletConnect(ClientMeta clientMeta, string bridgeUrl = null, ITransport transport = null, ICipher cipher = null, int chainId = 1, EventDelegator eventDelegator = null) : base(clientMeta, bridgeUrl, transport, cipher, chainId, eventDelegator)
		{
		}

		public WalletConnect(SavedSession savedSession, ITransport transport = null, ICipher cipher = null, EventDelegator eventDelegator = null) : base(savedSession, transport, cipher, eventDelegator)
		{
		}
	}
}
