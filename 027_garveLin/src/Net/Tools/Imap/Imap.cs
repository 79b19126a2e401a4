using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Security;
using System.Text;
using System.Threading;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Search;
using MailKit.Security;

namespace garveLin.Net.Tools.Imap {

	/// <summary>
	/// A small IMAP4 client over MailKit's ImapClient: one selected folder, messages named by their UID as text.
	/// </summary>
	public class Imap : IDisposable {
		readonly ImapClient client = new ImapClient();
		IMailFolder folder;

		/// <summary> What ended an Idle call: new or removed messages, changed flags, or the keep-alive interval. </summary>
		public class Imap4IdleNotification {
			public bool CountChanged { get; internal set; }
			public bool FlagsChanged { get; internal set; }
			public int Count { get; internal set; }
			public bool TimedOut => !CountChanged && !FlagsChanged;
		}

		public void Login(string host, ushort port, string user, string password, bool secure, bool useStartTls,
			RemoteCertificateValidationCallback validateServerCertificate) {
			if (validateServerCertificate != null)
				client.ServerCertificateValidationCallback = validateServerCertificate;
			var options = secure ? SecureSocketOptions.SslOnConnect : useStartTls ? SecureSocketOptions.StartTls : SecureSocketOptions.None;
			client.Connect(host, port, options);
			client.Authenticate(user, password);
		}

		public void SelectFolder(string name) {
			folder = client.GetFolder(name);
			folder.Open(FolderAccess.ReadWrite);
		}

		public List<string> GetUnseenItems() {
			return folder.Search(SearchQuery.NotSeen).Select(uid => uid.Id.ToString()).ToList();
		}

		public string FetchMessageAsEML(string id) {
			using (var stream = new MemoryStream()) {
				folder.GetMessage(Uid(id)).WriteTo(stream);
				return Encoding.UTF8.GetString(stream.ToArray());
			}
		}

		public void DeleteMessage(string id) {
			folder.AddFlags(Uid(id), MessageFlags.Deleted, true);
			folder.Expunge();
		}

		public void SetSeen(string id) {
			folder.AddFlags(Uid(id), MessageFlags.Seen, true);
		}

		public void LogOut() {
			if (client.IsConnected)
				client.Disconnect(true);
		}

		/// <summary> Waits in IMAP IDLE on the selected folder until the server reports a change or the interval has passed. </summary>
		public Imap4IdleNotification Idle(TimeSpan keepAliveInterval) {
			var notification = new Imap4IdleNotification();
			using (var done = new CancellationTokenSource(keepAliveInterval)) {
				EventHandler<EventArgs> countChanged = (s, e) => { notification.CountChanged = true; done.Cancel(); };
				EventHandler<MessageFlagsChangedEventArgs> flagsChanged = (s, e) => { notification.FlagsChanged = true; done.Cancel(); };
				folder.CountChanged += countChanged;
				folder.MessageFlagsChanged += flagsChanged;
				try {
					client.Idle(done.Token);
				} finally {
					folder.CountChanged -= countChanged;
					folder.MessageFlagsChanged -= flagsChanged;
				}
			}
			notification.Count = folder.Count;
			return notification;
		}

		static UniqueId Uid(string id) => new UniqueId(uint.Parse(id));

		public void Dispose() => client.Dispose();
	}
}
