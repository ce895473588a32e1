// Stand-in for Abderaware.Net.Mime.MessageBase, Message, HtmlMessage, Part and Header (outside
// Abderaware mail assembly), written from the callers in this tree. A message is turned into a
// System.Net.Mail.MailMessage: text/html and text/plain parts become its views, other parts (base64
// text, as the callers give them) become resources linked by Content-ID.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Net.Mail;
using System.Net.Mime;
using System.Text;

namespace Abderaware.Net.Mime
{
    public class Header
    {
        public Header(string name, string value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; private set; }

        public string Value { get; private set; }
    }

    public class Part
    {
        private readonly List<Header> _headers = new List<Header>();
        private readonly NameValueCollection _contentSubtypeParameters = new NameValueCollection();

        public Part(string contentType, string contentSubtype, string content)
        {
            ContentType = contentType;
            ContentSubtype = contentSubtype;
            Content = content;
        }

        public string ContentType { get; private set; }

        public string ContentSubtype { get; private set; }

        public string Content { get; private set; }

        public List<Header> Headers
        {
            get { return _headers; }
        }

        /// <summary>Parameters of the Content-Type header, such as name.</summary>
        public NameValueCollection ContentSubtypeParameters
        {
            get { return _contentSubtypeParameters; }
        }

        internal string HeaderValue(string name)
        {
            foreach (Header header in _headers)
                if (string.Equals(header.Name, name, StringComparison.OrdinalIgnoreCase))
                    return header.Value;
            return null;
        }

        internal string MediaType
        {
            get { return ContentType + "/" + ContentSubtype; }
        }

        /// <summary>A part that is neither text/html nor text/plain, as a resource for System.Net.Mail.</summary>
        internal LinkedResource ToResource()
        {
            bool base64 = string.Equals(HeaderValue("Content-Transfer-Encoding"), "base64", StringComparison.OrdinalIgnoreCase);
            byte[] data = base64 ? Convert.FromBase64String(Content) : Encoding.UTF8.GetBytes(Content);
            System.Net.Mime.ContentType type = new System.Net.Mime.ContentType(MediaType);
            string name = _contentSubtypeParameters["name"];
            if (name != null)
                type.Name = name.Trim('"');
            LinkedResource resource = new LinkedResource(new MemoryStream(data), type);
            string id = HeaderValue("Content-ID");
            if (id != null)
                resource.ContentId = id.Trim('<', '>');
            return resource;
        }
    }

    public abstract class MessageBase
    {
        /// <summary>Kept for the callers; nothing checks it.</summary>
        public static string LicenseKey { get; set; }

        public string To { get; set; }

        public string CC { get; set; }

        public string From { get; set; }

        public string Subject { get; set; }

        protected abstract void AddContent(MailMessage mail);

        internal MailMessage ToMailMessage()
        {
            MailMessage mail = new MailMessage();
            mail.From = new MailAddress(From);
            AddAddresses(mail.To, To);
            AddAddresses(mail.CC, CC);
            mail.Subject = Subject ?? "";
            mail.SubjectEncoding = Encoding.UTF8;
            mail.BodyEncoding = Encoding.UTF8;
            AddContent(mail);
            return mail;
        }

        private static void AddAddresses(MailAddressCollection addresses, string list)
        {
            if (list == null)
                return;
            foreach (string address in list.Split(',', ';'))
                if (address.Trim().Length > 0)
                    addresses.Add(address.Trim());
        }

        /// <summary>The message as MIME text, as System.Net.Mail writes it.</summary>
        public string GetMimeText()
        {
            string folder = Path.Combine(Path.GetTempPath(), "mime-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                using (MailMessage mail = ToMailMessage())
                {
                    SmtpClient client = new SmtpClient();
                    client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory;
                    client.PickupDirectoryLocation = folder;
                    client.Send(mail);
                }
                foreach (string file in Directory.GetFiles(folder))
                    return File.ReadAllText(file);
                return "";
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }
    }

    /// <summary>A message of one content type; a multipart one holds its Parts.</summary>
    public class Message : MessageBase
    {
        private readonly List<Part> _parts = new List<Part>();

        /// <summary>For a multipart message text is the preamble, which System.Net.Mail does not write.</summary>
        public Message(string contentType, string contentSubtype, string text)
        {
            ContentType = contentType;
            ContentSubtype = contentSubtype;
            Text = text;
        }

        public string ContentType { get; private set; }

        public string ContentSubtype { get; private set; }

        public string Text { get; private set; }

        public List<Part> Parts
        {
            get { return _parts; }
        }

        protected override void AddContent(MailMessage mail)
        {
            List<Part> parts = string.Equals(ContentType, "multipart", StringComparison.OrdinalIgnoreCase)
                ? _parts : new List<Part> { new Part(ContentType, ContentSubtype, Text) };
            AlternateView html = null;
            List<LinkedResource> resources = new List<LinkedResource>();
            foreach (Part part in parts)
            {
                if (part.MediaType == MediaTypeNames.Text.Html)
                    mail.AlternateViews.Add(html = AlternateView.CreateAlternateViewFromString(part.Content, Encoding.UTF8, part.MediaType));
                else if (part.MediaType == MediaTypeNames.Text.Plain)
                    mail.AlternateViews.Insert(0, AlternateView.CreateAlternateViewFromString(part.Content, Encoding.UTF8, part.MediaType));
                else
                    resources.Add(part.ToResource());
            }
            // Mono's SmtpClient writes a lone view without its linked resources unless the message has a body.
            if (html != null && resources.Count > 0 && mail.Body == null)
                mail.Body = "";
            foreach (LinkedResource resource in resources)
            {
                if (html != null)
                    html.LinkedResources.Add(resource);
                else
                {
                    Attachment attachment = new Attachment(resource.ContentStream, resource.ContentType);
                    attachment.ContentId = resource.ContentId;
                    attachment.ContentDisposition.Inline = true;
                    mail.Attachments.Add(attachment);
                }
            }
        }
    }

    /// <summary>A message with a plain text and an HTML form of the same content.</summary>
    public class HtmlMessage : MessageBase
    {
        public HtmlMessage(string text, string html)
        {
            Text = text;
            Html = html;
        }

        public string Text { get; private set; }

        public string Html { get; private set; }

        protected override void AddContent(MailMessage mail)
        {
            mail.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(Text ?? "", Encoding.UTF8, MediaTypeNames.Text.Plain));
            mail.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(Html ?? "", Encoding.UTF8, MediaTypeNames.Text.Html));
        }
    }
}
