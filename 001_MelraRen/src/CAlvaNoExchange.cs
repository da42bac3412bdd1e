using System;
using System.Xml.Schema;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Xsl;
using System.Xml.Serialization;
using System.Net;
using Microsoft.Exchange.WebServices.Data;
using System.DirectoryServices.AccountManagement;
using System.Management.Automation;
using System.Diagnostics;
using System.Security;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Linq;
using System.DirectoryServices;
using System.Net.Security;


namespace MelraRen
{
    #region exchange adapter
    /// <summary>
    /// CEUEWSExchange
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("A1D8780F-CBFD-4C6D-82F9-DB35EA75B07D")]
    [ComVisible(true)]
    public class CAlvaNoExchange : IAlvaNoExchange
    {
        private ExchangeService service = null;

        #region ews Instance public interfaces
        /// <summary>
        /// Accepts a server certificate only when the TLS handshake reported no policy error; any
        /// name mismatch, untrusted chain or missing certificate makes the HTTPS call fail.
        /// </summary>
        public static bool CertificateValidationCallBack(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return sslPolicyErrors == SslPolicyErrors.None;
        }
        //////////////////////////////////////////////////////////////////////////
        // 1.Int64 Connect(String server, String domain, String username, String password, Boolean trace);
        // mission: establish a connection to the exchange server to prepare for subsequent data processing.
        // ret   : return 0, succeed; return <0, fail
        // param : string1, server
        // 		   string2, user domain - if you leave it blank, it will try default credentials and find email address from AD
        //		   string3, user name - if you leave it blank, it will try default credentials and find email address from AD
        // 		   string4, user password
        //         bool5, trace: true, record log information to a file; false, no trace
        public Int64 Connect(String server, String domain, String username, String password, Boolean trace)
        {
            try
            {
                // The callback is set on the process-wide ServicePointManager, so it applies to
                // every HTTPS request made in this process, not only to this service.
                ServicePointManager.ServerCertificateValidationCallback = new RemoteCertificateValidationCallback(CAlvaNoExchange.CertificateValidationCallBack);
                service = new ExchangeService(ExchangeVersion.Exchange2010, System.TimeZoneInfo.Utc);
                // An empty server name falls back to the local machine; a null server throws here
                // and is reported as -1 by the catch below.
                if (server.Length == 0)
                    server = "localhost";
                String url = string.Format("https://{0}/ews/Exchange.asmx", server);
                service.Url = new Uri(url);

                NetworkCredential creds = null;
                // Explicit credentials are used only when domain, user and password are all
                // non-empty; if any one is empty, the current process identity is used and the
                // given values are ignored.
                if (domain.Length != 0 && username.Length != 0 && password.Length != 0)
                {
                    creds = new NetworkCredential(username, password, domain);
                    CEuUploadHlp.UseDefaultCredentials = false;
                    CAlvaNoLog.WriteLogFile(string.Format("exchange connect:{0}, user:{1}", url, username));
                }
                else
                {
                    creds = CredentialCache.DefaultNetworkCredentials;
                    CAlvaNoLog.WriteLogFile(string.Format("exchange connect:{0}, user:{1}", url, UserPrincipal.Current.Name));
                    // With default credentials the username is replaced by the current principal's
                    // name, which is the value the directory check below searches for.
                    username = UserPrincipal.Current.Name;
                }
                service.Credentials = creds;
                CEuUploadHlp.ServiceCredentials = creds;
                CAlvaNoLog.WriteLogFile(string.Format("environment domain:{0}, user:{1}", Environment.UserDomainName, Environment.UserName));

                service.UserAgent = "DrateVan";
                service.ReturnClientRequestId = true;
                service.SendClientLatencies = true;
                service.EnableScpLookup = true;

                // With pre-authentication off, the first request is sent without credentials and
                // the server's challenge decides the authentication scheme.
                service.PreAuthenticate = false;
                service.UseDefaultCredentials = false;
                if (trace)
                {
                    service.TraceEnabled = true;
                    service.TraceEnablePrettyPrinting = true;
                    service.TraceListener = new CAlvaNoLog();
                }

                // load all smtp addresses from the directory
                CServiceImperson.ReLoadAllSmtpAdress();
                if (CServiceImperson.CheckExchangeValid(service, username))
                    return 0;
                else
                    return -1;
            }
            catch (Exception ex)
            {
                // Any exception during setup, including a null argument, becomes -1, so callers
                // cannot tell the causes apart except from the log.
                CAlvaNoLog.WriteLogFile(string.Format("exchange connect fail, error:{0}", ex.Message));
                return -1;
            }

        }

        //////////////////////////////////////////////////////////////////////////
        // 2.EWSMailbox OpenMailBox(String MaiboxAdress);
        // mission: Open the mailbox
        // ret   : return a pointer
        // param : strMailBox, mailbox string
        public IAlvaNoMailbox OpenMailBox(String MaiboxAdress)
        {
            // Returns null when Initialize reports a non-zero code or throws; callers must check
            // for null before use.
            IAlvaNoMailbox mailbox = null;
            try
            {
                // All mailboxes share the one service created by Connect, so Connect must succeed
                // before any mailbox is opened.
                IAlvaNoMailbox mailboxtmp = new CAlvaNoMailbox(MaiboxAdress, service);
                Int64 nRet = mailboxtmp.Initialize();
                if (nRet == 0)
                    mailbox = mailboxtmp;
            }
            catch (Exception ex)
            {
                CAlvaNoLog.WriteLogFile(string.Format("mailbox \"{0}\" open fail, error:{1}", MaiboxAdress, ex.Message));
                mailbox = null;
            }
            return mailbox;
        }
        #endregion
    }


    #endregion
}
