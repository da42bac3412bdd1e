// Stand-in for Exchange's EWS HTTPS endpoint, for the one raw request the project builds by hand:
// UploadItems posted to https://localhost:PORT/ews/Exchange.asmx. It listens on a loopback port
// with the certificate that stubs/Exchange/setup-certificate.sh made (EXCHANGE_STANDIN_CERT names
// another PKCS#12 file), asks for HTTP Basic authentication checked against the directory, honours
// ExchangeImpersonation (ApplicationImpersonation role), and stores each uploaded Data as the new
// item's MIME content in its ParentFolderId folder (Exchange's FastTransfer stream is not read).
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Security;
using System.Text;
using System.Threading;
using System.Xml;

namespace ExchangeStandIn
{
    public class UploadEndpoint : IDisposable
    {
        const string Messages = "http://schemas.microsoft.com/exchange/services/2006/messages";
        const string Types = "http://schemas.microsoft.com/exchange/services/2006/types";
        readonly TcpListener listener;
        readonly X509Certificate2 certificate;

        /// <summary>Starts listening on 127.0.0.1 at the port (0: any free port, see Port).</summary>
        public UploadEndpoint(int port)
        {
            certificate = new X509Certificate2(Environment.GetEnvironmentVariable("EXCHANGE_STANDIN_CERT") ?? "/usr/local/share/exchange-standin/localhost.pfx", "standin");
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }

        public void Dispose() { listener.Stop(); }

        void Accept()
        {
            while (true)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Serve(client));
            }
        }

        void Serve(TcpClient client)
        {
            using (client)
            using (SslStream ssl = new SslStream(client.GetStream()))
            {
                try
                {
                    ssl.AuthenticateAsServer(certificate, false, SslProtocols.Tls12, false);
                    string[] head = ReadHead(ssl).Split(new[] { "\r\n" }, StringSplitOptions.None);
                    Dictionary<string, string> headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    for (int i = 1; i < head.Length; i++)
                        if (head[i].IndexOf(':') > 0)
                            headers[head[i].Substring(0, head[i].IndexOf(':'))] = head[i].Substring(head[i].IndexOf(':') + 1).Trim();
                    if (headers.ContainsKey("Expect") && headers["Expect"].StartsWith("100"))
                        Write(ssl, "100 Continue", null, null);
                    byte[] body = new byte[headers.ContainsKey("Content-Length") ? int.Parse(headers["Content-Length"]) : 0];
                    for (int n = 0, read; n < body.Length; n += read)
                        if ((read = ssl.Read(body, n, body.Length - n)) == 0)
                            return;
                    string[] request = head[0].Split(' ');
                    if (request[0] != "POST" || !string.Equals(request[1], "/ews/Exchange.asmx", StringComparison.OrdinalIgnoreCase))
                    {
                        Write(ssl, "404 Not Found", null, "");
                        return;
                    }
                    DirectoryUser caller = Authenticate(headers.ContainsKey("Authorization") ? headers["Authorization"] : "");
                    // Only Basic authentication is accepted; Exchange also offers NTLM and
                    // Negotiate, which get 401 here.
                    if (caller == null)
                        Write(ssl, "401 Unauthorized", "WWW-Authenticate: Basic realm=\"localhost\"\r\n", "");
                    else
                        Respond(ssl, caller, body);
                }
                catch (Exception e)
                {
                    Console.Error.WriteLine("UploadItems endpoint: " + e.Message);
                }
            }
        }

        static DirectoryUser Authenticate(string authorization)
        {
            Organisation org = Organisation.Open();
            if (org == null || !authorization.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase))
                return null;
            string pair = Encoding.UTF8.GetString(Convert.FromBase64String(authorization.Substring(6).Trim()));
            int colon = pair.IndexOf(':');
            return colon < 0 ? null : org.Authenticate(pair.Substring(0, colon), pair.Substring(colon + 1));
        }

        void Respond(SslStream ssl, DirectoryUser caller, byte[] body)
        {
            XmlDocument doc = new XmlDocument { XmlResolver = null };
            doc.LoadXml(Encoding.UTF8.GetString(body));
            XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("t", Types);
            ns.AddNamespace("m", Messages);
            DirectoryUser user = caller;
            XmlElement sid = (XmlElement)doc.SelectSingleNode("//t:ExchangeImpersonation/t:ConnectingSID/*", ns);
            if (sid != null)
            {
                if (!caller.Roles.Exists(r => string.Equals(r, "ApplicationImpersonation", StringComparison.OrdinalIgnoreCase)))
                {
                    Fault(ssl, "ErrorImpersonateUserDenied", "The account does not have permission to impersonate the requested user.");
                    return;
                }
                user = Organisation.Open().FindUser(sid.InnerText.Trim());
                if (user == null)
                {
                    Fault(ssl, "ErrorNonExistentMailbox", "The SMTP address has no mailbox associated with it.");
                    return;
                }
            }
            // Any request without UploadItems gets ErrorInvalidRequest, whereas Exchange serves
            // every EWS operation at this URL.
            if (doc.SelectSingleNode("//m:UploadItems", ns) == null)
            {
                Fault(ssl, "ErrorInvalidRequest", "The request is invalid.");
                return;
            }
            StringBuilder s = new StringBuilder("<?xml version=\"1.0\" encoding=\"utf-8\"?><s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body>");
            s.Append("<m:UploadItemsResponse xmlns:m=\"" + Messages + "\" xmlns:t=\"" + Types + "\"><m:ResponseMessages>");
            foreach (XmlElement item in doc.SelectNodes("//m:UploadItems/m:Items/t:Item", ns))
            {
                XmlElement parent = (XmlElement)item.SelectSingleNode("t:ParentFolderId", ns);
                StoreFolder folder = Mailboxes.Folder(parent == null ? null : parent.GetAttribute("Id"));
                string error = folder == null ? "ErrorFolderNotFound" : !string.Equals(folder.Owner, user.AccountName, StringComparison.OrdinalIgnoreCase) ? "ErrorAccessDenied" : null;
                if (error != null)
                {
                    s.Append("<m:UploadItemsResponseMessage ResponseClass=\"Error\"><m:MessageText>").Append(error == "ErrorAccessDenied" ? "Access is denied." : "The specified folder could not be found in the store.")
                        .Append("</m:MessageText><m:ResponseCode>").Append(error).Append("</m:ResponseCode><m:DescriptiveLinkKey>0</m:DescriptiveLinkKey></m:UploadItemsResponseMessage>");
                    continue;
                }
                XmlNode data = item.SelectSingleNode("t:Data", ns);
                StoreItem stored = new StoreItem { ItemClass = "IPM.Note", Content = Convert.FromBase64String(data == null ? "" : data.InnerText) };
                ItemContent.ReadMime(stored);
                // Uploaded items are always stored as read (Flags 1), whatever flags the upload
                // carried.
                stored["Flags"] = "1";
                stored["Size"] = stored.Content.Length.ToString();
                Mailboxes.Save(stored, folder);
                // The change key repeats the item id; Exchange gives a separate change key that
                // changes with each update.
                s.Append("<m:UploadItemsResponseMessage ResponseClass=\"Success\"><m:ResponseCode>NoError</m:ResponseCode><m:ItemId Id=\"")
                    .Append(stored.Id).Append("\" ChangeKey=\"").Append(stored.Id).Append("\"/></m:UploadItemsResponseMessage>");
            }
            Write(ssl, "200 OK", null, s.Append("</m:ResponseMessages></m:UploadItemsResponse></s:Body></s:Envelope>").ToString());
        }

        static void Fault(SslStream ssl, string code, string message)
        {
            Write(ssl, "500 Internal Server Error", null, "<?xml version=\"1.0\" encoding=\"utf-8\"?><s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body><s:Fault>" +
                "<faultcode xmlns:a=\"" + Types + "\">a:" + code + "</faultcode><faultstring xml:lang=\"en-US\">" + SecurityElement.Escape(message) +
                "</faultstring><detail><e:ResponseCode xmlns:e=\"" + Types + "\">" + code + "</e:ResponseCode></detail></s:Fault></s:Body></s:Envelope>");
        }

        static void Write(SslStream ssl, string status, string extraHeaders, string body)
        {
            byte[] content = body == null ? null : Encoding.UTF8.GetBytes(body);
            StringBuilder h = new StringBuilder("HTTP/1.1 ").Append(status).Append("\r\n");
            // Every response closes the connection after one request, so a client needs a new TLS
            // connection for each call.
            if (content != null)
                h.Append("Content-Type: text/xml; charset=utf-8\r\nContent-Length: ").Append(content.Length).Append("\r\nConnection: close\r\n").Append(extraHeaders);
            byte[] bytes = Encoding.ASCII.GetBytes(h.Append("\r\n").ToString());
            ssl.Write(bytes, 0, bytes.Length);
            if (content != null)
                ssl.Write(content, 0, content.Length);
            ssl.Flush();
        }

        static string ReadHead(Stream s)
        {
            StringBuilder head = new StringBuilder();
            int b;
            while (!head.ToString().EndsWith("\r\n\r\n") && (b = s.ReadByte()) >= 0)
                head.Append((char)b);
            return head.ToString().TrimEnd();
        }
    }
}
