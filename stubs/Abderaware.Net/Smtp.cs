// Stand-in for Abderaware.Net.Smtp (outside Abderaware mail assembly), written from the callers in
// this tree. Connect checks that the server answers with its greeting; SendMessage hands the message
// to System.Net.Mail.SmtpClient for that server.
using System;
using System.IO;
using System.Net;
using System.Net.Mail;
using System.Net.Sockets;
using Abderaware.Net.Mime;

namespace Abderaware.Net
{
    public class Smtp
    {
        public enum AuthenticationTypes
        {
            None,
            Login,
            LoginUsingAuthLogin
        }

        private string _host;
        private int _port;

        /// <summary>Kept for the callers; nothing checks it.</summary>
        public static string LicenseKey { get; set; }

        public AuthenticationTypes AuthenticationType { get; set; }

        public string LogonName { get; set; }

        public string LogonPassword { get; set; }

        /// <summary>Connects to the server within timeout seconds and reads its 220 greeting.</summary>
        public void Connect(string host, int port, int timeout)
        {
            using (TcpClient client = new TcpClient())
            {
                IAsyncResult connecting = client.BeginConnect(host, port, null, null);
                if (!connecting.AsyncWaitHandle.WaitOne(timeout * 1000))
                    throw new TimeoutException("No answer from SMTP server " + host + ":" + port);
                client.EndConnect(connecting);
                NetworkStream stream = client.GetStream();
                stream.ReadTimeout = timeout * 1000;
                StreamReader reader = new StreamReader(stream);
                string greeting = reader.ReadLine();
                if (greeting == null || !greeting.StartsWith("220"))
                    throw new SmtpException("SMTP server " + host + ":" + port + " answered: " + greeting);
                StreamWriter writer = new StreamWriter(stream);
                writer.Write("QUIT\r\n");
                writer.Flush();
            }
            _host = host;
            _port = port;
        }

        public void Disconnect()
        {
            _host = null;
        }

        /// <summary>Sends the message through the connected server, waiting at most timeout seconds.</summary>
        public void SendMessage(MessageBase message, int timeout)
        {
            if (_host == null)
                throw new InvalidOperationException("Not connected to an SMTP server.");
            SmtpClient client = new SmtpClient(_host, _port);
            client.Timeout = timeout * 1000;
            if (AuthenticationType != AuthenticationTypes.None && !string.IsNullOrEmpty(LogonName))
                client.Credentials = new NetworkCredential(LogonName, LogonPassword);
            using (MailMessage mail = message.ToMailMessage())
                client.Send(mail);
        }
    }
}
