// Stand-in for OutlookStorage (no package): an Outlook .msg message, read by MsgReader.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using MsgReader.Outlook;

namespace OutlookStorage
{
    public enum RecipientType
    {
        To,
        CC,
        BCC,
        Unknown,
    }

    public class Message : IDisposable
    {
        private const string TransportMessageHeadersProperty = "007D";
        private readonly Storage.Message message;

        public class Recipient
        {
            public RecipientType Type { get; internal set; }
            public string Email { get; internal set; }
            public string DisplayName { get; internal set; }
        }

        public class Attachment
        {
            public string Filename { get; internal set; }
            public byte[] Data { get; internal set; }
        }

        public Message(Stream stream)
        {
            message = new Storage.Message(stream, FileAccess.Read, false);
        }

        public string From => message.Sender?.DisplayName;
        public string FromEmail => message.Sender?.Email;
        public string Subject => message.Subject;
        public string BodyRTF => message.BodyRtf;

        public List<Recipient> Recipients => message.Recipients.Select(r => new Recipient
        {
            Email = r.Email,
            DisplayName = r.DisplayName,
            Type = r.Type == MsgReader.Outlook.RecipientType.To ? RecipientType.To
                 : r.Type == MsgReader.Outlook.RecipientType.Cc ? RecipientType.CC
                 : r.Type == MsgReader.Outlook.RecipientType.Bcc ? RecipientType.BCC
                 : RecipientType.Unknown,
        }).ToList();

        public List<Attachment> Attachments => message.Attachments.OfType<Storage.Attachment>()
            .Select(a => new Attachment { Filename = a.FileName, Data = a.Data }).ToList();

        /// <summary>
        /// Only the transport message headers (007D) are offered; other properties give null.
        /// </summary>
        public string GetMapiPropertyString(string propIdentifier)
            => propIdentifier == TransportMessageHeadersProperty ? message.TransportMessageHeaders ?? "" : null;

        public void Dispose() => message.Dispose();
    }
}
