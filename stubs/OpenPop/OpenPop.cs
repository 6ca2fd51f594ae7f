// Stand-in for the OpenPop.NET POP3 library (Pop3Client, Message, MessagePart, MessageHeader): the members PhotoFrame calls, over MailKit/MimeKit.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using MailKit;
using MailKit.Security;
using MimeKit;

namespace OpenPop.Mime.Header
{
    public class RfcMailAddress
    {
        public string Address { get; private set; }
        public string DisplayName { get; private set; }
        public string Raw { get; private set; }

        internal RfcMailAddress(InternetAddress address)
        {
            Raw = address.ToString();
            DisplayName = address.Name ?? "";
            var mailbox = address as MailboxAddress;
            Address = mailbox != null ? mailbox.Address : "";
        }
    }

    public class MessageHeader
    {
        public string Subject { get; private set; }
        public RfcMailAddress From { get; private set; }

        internal MessageHeader(MimeMessage message)
        {
            Subject = message.Subject ?? "";
            var from = message.From.FirstOrDefault();
            From = from != null ? new RfcMailAddress(from) : null;
        }
    }
}

namespace OpenPop.Mime
{
    using OpenPop.Mime.Header;

    public class MessagePart
    {
        public string FileName { get; private set; }
        public string ContentType { get; private set; }
        public byte[] Body { get; private set; }

        internal MessagePart(MimeEntity entity)
        {
            ContentType = entity.ContentType.MimeType;
            FileName = (entity as MimePart)?.FileName ?? entity.ContentType.Name ?? "(no name)";
            using (var ms = new MemoryStream())
            {
                var part = entity as MimePart;
                if (part != null && part.Content != null)
                    part.Content.DecodeTo(ms);
                else if (entity is MimeKit.MessagePart rfc822 && rfc822.Message != null)
                    rfc822.Message.WriteTo(ms);
                Body = ms.ToArray();
            }
        }

        // A part is an attachment when it is neither text nor multipart, or when it is not marked inline.
        internal static bool IsAttachment(MimeEntity entity)
        {
            if (entity is Multipart) return false;
            bool isText = entity.ContentType.IsMimeType("text", "*");
            if (!isText) return true;
            return entity.ContentDisposition != null && entity.ContentDisposition.IsAttachment;
        }
    }

    public class Message
    {
        public MessageHeader Headers { get; private set; }
        private readonly MimeMessage _message;

        internal Message(MimeMessage message)
        {
            _message = message;
            Headers = new MessageHeader(message);
        }

        public List<MessagePart> FindAllAttachments()
        {
            return _message.BodyParts.Where(MessagePart.IsAttachment).Select(e => new MessagePart(e)).ToList();
        }
    }
}

namespace OpenPop.Pop3
{
    using OpenPop.Mime;

    public class Pop3Client : IDisposable
    {
        private readonly MailKit.Net.Pop3.Pop3Client _client = new MailKit.Net.Pop3.Pop3Client();

        public bool Connected { get { return _client.IsConnected; } }

        public void Connect(string hostname, int port, bool useSsl)
        {
            _client.Connect(hostname, port, useSsl ? SecureSocketOptions.SslOnConnect : SecureSocketOptions.None);
        }

        public void Authenticate(string username, string password)
        {
            _client.Authenticate(username, password);
        }

        public int GetMessageCount()
        {
            return _client.GetMessageCount();
        }

        // messageNumber counts from 1 as in POP3.
        public Message GetMessage(int messageNumber, IProgress<long> progress = null)
        {
            return new Message(_client.GetMessage(messageNumber - 1, default(System.Threading.CancellationToken), progress == null ? null : new Progress(progress)));
        }

        public void Disconnect()
        {
            if (_client.IsConnected) _client.Disconnect(true);
        }

        public void Dispose()
        {
            try { Disconnect(); } catch (Exception) { }
            _client.Dispose();
        }

        private sealed class Progress : ITransferProgress
        {
            private readonly IProgress<long> _progress;
            public Progress(IProgress<long> progress) { _progress = progress; }
            public void Report(long bytesTransferred, long totalSize) { _progress.Report(bytesTransferred); }
            public void Report(long bytesTransferred) { _progress.Report(bytesTransferred); }
        }
    }
}
