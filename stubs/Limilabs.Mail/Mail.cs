// Stand-in for the Limilabs mail library (POP3/IMAP clients, MailBuilder, IMail): the members clsPOPMail calls, over MailKit/MimeKit.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Net.Pop3;
using MailKit.Search;
using MailKit.Security;
using MimeKit;

namespace Limilabs.Mail.Headers
{
    public abstract class MailAddress
    {
        public string Name { get; protected set; }
        public abstract string Render();
    }

    public sealed class MailBox : MailAddress
    {
        public string Address { get; private set; }
        public MailBox(string address, string name) { Address = address; Name = name; }
        public override string Render() { return new MailboxAddress(Name ?? "", Address ?? "").ToString(); }
    }

    public sealed class MailGroup : MailAddress
    {
        public IList<MailAddress> Addresses { get; private set; }
        public MailGroup(string name, IList<MailAddress> addresses) { Name = name; Addresses = addresses; }
        public override string Render() { return Name + ": " + string.Join(", ", Addresses.Select(a => a.Render())) + ";"; }
    }
}

namespace Limilabs.Mail
{
    using Limilabs.Mail.Headers;

    public sealed class MimeText
    {
        public string Text { get; internal set; }
    }

    public interface IMail
    {
        IList<MailBox> From { get; }
        IList<MailAddress> To { get; }
        DateTime? Date { get; }
        string Subject { get; }
        string MessageID { get; }
        bool IsHtml { get; }
        MimeText HtmlData { get; }
        MimeText TextData { get; }
        string TextDataString { get; }
        string GetTextFromHtml();
    }

    public sealed class MailBuilder
    {
        public IMail CreateFromEml(byte[] eml) { return new Mail(MimeMessage.Load(new MemoryStream(eml))); }
        public IMail CreateFromEml(string eml) { return CreateFromEml(Encoding.Default.GetBytes(eml)); }
    }

    internal sealed class Mail : IMail
    {
        readonly MimeMessage m;
        internal Mail(MimeMessage m) { this.m = m; }

        static MailAddress Convert(InternetAddress a)
        {
            var group = a as GroupAddress;
            if (group != null) return new MailGroup(group.Name, group.Members.Select(Convert).ToList());
            var box = (MailboxAddress)a;
            return new MailBox(box.Address, box.Name);
        }

        public IList<MailBox> From { get { return m.From.Mailboxes.Select(b => new MailBox(b.Address, b.Name)).ToList(); } }
        public IList<MailAddress> To { get { return m.To.Select(Convert).ToList(); } }
        public DateTime? Date { get { return m.Headers.Contains(HeaderId.Date) ? m.Date.LocalDateTime : (DateTime?)null; } }
        public string Subject { get { return m.Subject; } }
        public string MessageID { get { return m.MessageId; } }
        public bool IsHtml { get { return m.HtmlBody != null; } }
        public MimeText HtmlData { get { return m.HtmlBody == null ? null : new MimeText { Text = m.HtmlBody }; } }
        public MimeText TextData { get { return m.TextBody == null ? null : new MimeText { Text = m.TextBody }; } }
        public string TextDataString { get { return m.TextBody ?? ""; } }

        public string GetTextFromHtml()
        {
            string html = m.HtmlBody ?? m.TextBody ?? "";
            string text = System.Text.RegularExpressions.Regex.Replace(html, "<(br|/p|/div)[^>]*>", "\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            text = System.Text.RegularExpressions.Regex.Replace(text, "<[^>]*>", "");
            return System.Net.WebUtility.HtmlDecode(text).Trim();
        }
    }
}

namespace Limilabs.Client
{
    /// <summary>Common part of the POP3 and IMAP clients.</summary>
    public abstract class ClientBase<T> where T : MailService
    {
        internal readonly T Client;
        protected ClientBase(T client) { Client = client; }
        protected abstract int DefaultPort { get; }
        protected abstract int DefaultSslPort { get; }

        public void Connect(string host) { Connect(host, DefaultPort); }
        public void Connect(string host, int port) { Client.Connect(host, port, SecureSocketOptions.StartTlsWhenAvailable); }
        public void ConnectSSL(string host) { ConnectSSL(host, DefaultSslPort); }
        public void ConnectSSL(string host, int port) { Client.Connect(host, port, SecureSocketOptions.SslOnConnect); }
        public void Login(string user, string password) { Client.Authenticate(user, password); }

        public void Close()
        {
            if (Client.IsConnected) Client.Disconnect(true);
        }

        internal static byte[] ToBytes(MimeMessage message)
        {
            var ms = new MemoryStream();
            message.WriteTo(ms);
            return ms.ToArray();
        }
    }
}

namespace Limilabs.Client.POP3
{
    public sealed class Pop3 : Limilabs.Client.ClientBase<Pop3Client>
    {
        public Pop3() : base(new Pop3Client()) { }
        protected override int DefaultPort { get { return 110; } }
        protected override int DefaultSslPort { get { return 995; } }

        /// <summary>The UIDs of the messages in the mailbox, in server order.</summary>
        public List<string> GetAll() { return Client.GetMessageUids().ToList(); }
        public byte[] GetHeadersByNumber(int number)
        {
            var ms = new MemoryStream();
            Client.GetMessageHeaders(number - 1).WriteTo(ms);
            return ms.ToArray();
        }
        public byte[] GetMessageByUID(string uid)
        {
            int index = Client.GetMessageUids().IndexOf(uid);
            if (index < 0) throw new ArgumentException("No message with UID " + uid);
            return ToBytes(Client.GetMessage(index));
        }
        public void DeleteMessageByUID(string uid)
        {
            int index = Client.GetMessageUids().IndexOf(uid);
            if (index < 0) throw new ArgumentException("No message with UID " + uid);
            Client.DeleteMessage(index);
        }
    }
}

namespace Limilabs.Client.IMAP
{
    public enum Flag { All }

    public sealed class Imap : Limilabs.Client.ClientBase<ImapClient>
    {
        public Imap() : base(new ImapClient()) { }
        protected override int DefaultPort { get { return 143; } }
        protected override int DefaultSslPort { get { return 993; } }

        public void SelectInbox() { Client.Inbox.Open(FolderAccess.ReadWrite); }
        public void ExamineInbox() { Client.Inbox.Open(FolderAccess.ReadOnly); }
        public List<long> SearchFlag(Flag flag) { return Client.Inbox.Search(SearchQuery.All).Select(u => (long)u.Id).ToList(); }
        public byte[] GetMessageByUID(long uid) { return ToBytes(Client.Inbox.GetMessage(new UniqueId((uint)uid))); }
        public void DeleteMessageByUID(long uid) { Client.Inbox.AddFlags(new UniqueId((uint)uid), MessageFlags.Deleted, true); Client.Inbox.Expunge(); }
    }
}
