/*
 * Uploads a raw item into an Exchange folder through the EWS UploadItems operation, by posting a
 * hand-built SOAP request over HttpWebRequest instead of using the managed API's own calls.
 * UploadNew is the entry point: it creates the request, has BuildUploadNewRequest produce the
 * envelope, posts it as UTF-8 and reads the new item id from the response using the lazily built
 * namespace table. Credentials come from two static fields that every call shares, so they must be
 * set before UploadNew runs. Errors inside the request exchange are logged and caught, so the
 * caller gets null instead of an exception.
 */
using System;
using System.Net;
using System.IO;
using System.Security.Principal;
using System.Xml;
using Microsoft.Exchange.WebServices.Data;

namespace MelraRen
{
    internal class CEuUploadHlp
    {
        /// <summary>
        /// Read only when UseDefaultCredentials is false; being static, it applies to every upload
        /// in the process.
        /// </summary>
        public static NetworkCredential ServiceCredentials = null;
        public static bool UseDefaultCredentials = true;
        private static XmlNamespaceManager namespaceManager = null;

        /// <summary>
        /// Created on first access and then reused; the prefixes s and m must match those in the
        /// XPath used by UploadNew.
        /// </summary>
        static XmlNamespaceManager NamespaceManager
        {
            get
            {
                if (namespaceManager == null)
                {
                    namespaceManager = new XmlNamespaceManager(new NameTable());
                    namespaceManager.AddNamespace("s", "http://schemas.xmlsoap.org/soap/envelope/");
                    namespaceManager.AddNamespace("xs", "http://www.w3.org/2001/XMLSchema-instance");
                    namespaceManager.AddNamespace("xsd", "http://www.w3.org/2001/XMLSchema");
                    namespaceManager.AddNamespace("h", "http://schemas.microsoft.com/exchange/services/2006/types");
                    namespaceManager.AddNamespace("t", "http://schemas.microsoft.com/exchange/services/2006/types");
                    namespaceManager.AddNamespace("m", "http://schemas.microsoft.com/exchange/services/2006/messages");
                }
                return namespaceManager;
            }
        }

        /// <summary>
        /// Targets the service's EWS URL and hands the request back through the ref parameter;
        /// ContentLength is left unset here because the caller only knows it after encoding the
        /// body.
        /// </summary>
        private static void CreateHttpWebRequest(ExchangeService service, ref HttpWebRequest oRequest)
        {
            HttpWebRequest req = (HttpWebRequest)HttpWebRequest.Create(service.Url);
            req.Headers.Add("UserAgent", "DrateVan");
            req.Method = "POST";
            req.ContentType = "text/xml";
            req.Headers.Add("Translate", "f");
            req.Headers.Add("Pragma", "no-cache");
            req.Headers.Add("return-client-request-id", "true");
            req.Headers.Add("PreAuthenticate", false.ToString());
            // When UseDefaultCredentials is true, the process identity is used and
            // ServiceCredentials is not set, as setting Credentials would replace it.
            req.UseDefaultCredentials = UseDefaultCredentials;
            if (!UseDefaultCredentials)
                req.Credentials = ServiceCredentials;
            oRequest = req;
            if (CAlvaNoLog.isTrace)
            {
                CAlvaNoLog.WriteLogFile(string.Format("CreateHttpWebRequest: {0} - {1} - {2}", service.Url, UseDefaultCredentials, ServiceCredentials));
            }
        }

        /// <summary>
        /// Builds the envelope as plain text, inserting the folder id, the impersonation id and the
        /// content directly; the version header is fixed to Exchange2010_SP2 whatever version the
        /// service object carries.
        /// </summary>
        private static string BuildUploadNewRequest(ExchangeService service,
            FolderId CurFolder, byte[] content)
        {
            string requeststring = string.Empty;

            System.Text.StringBuilder soapRequest = new System.Text.StringBuilder();

            soapRequest.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n");
            soapRequest.Append("<soap:Envelope\r\n" +
                "  xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"\r\n    " +
                "xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\"\r\n " +
                "xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"\r\n " +
                "xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"\r\n    " +
                "xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\">\r\n");

            soapRequest.Append("<soap:Header>\r\n");
            soapRequest.Append("    <t:RequestServerVersion Version=\"");
            soapRequest.Append(ExchangeVersion.Exchange2010_SP2.ToString());
            soapRequest.Append("\"/>\r\n");
            // service.ImpersonatedUserId is dereferenced without a check, so a service without
            // impersonation throws here; because UploadNew calls this inside its try block, that
            // ends as a logged error and a null result.
            soapRequest.Append("        <t:ExchangeImpersonation>\r\n");
            soapRequest.Append("        <t:ConnectingSID>\r\n");
            // The element name is the id type itself, so an IdType of SmtpAddress yields an
            // SmtpAddress element wrapping the id.
            soapRequest.Append("             <t:");
            soapRequest.Append(service.ImpersonatedUserId.IdType.ToString());
            soapRequest.Append(">");
            soapRequest.Append(service.ImpersonatedUserId.Id);
            soapRequest.Append("</t:");
            soapRequest.Append(service.ImpersonatedUserId.IdType.ToString());
            soapRequest.Append(">\r\n");
            soapRequest.Append("        </t:ConnectingSID>\r\n");
            soapRequest.Append("        </t:ExchangeImpersonation>\r\n");
            soapRequest.Append("</soap:Header>\r\n");

            soapRequest.Append("    <soap:Body>\r\n");
            soapRequest.Append("        <m:UploadItems>\r\n");
            soapRequest.Append("            <m:Items>\r\n");
            // CreateNew makes the server create a fresh item instead of updating one, so the
            // parent folder is the only target given.
            soapRequest.Append("                <t:Item CreateAction=\"CreateNew\">\r\n");
            soapRequest.Append("                    <t:ParentFolderId Id=\"");
            soapRequest.Append(CurFolder.UniqueId);
            soapRequest.Append("\"/>\r\n");
            soapRequest.Append("                    <t:Data>");
            // Base64 turns every 3 bytes into 4 characters, so 300 bytes of content become 400
            // characters of request text.
            soapRequest.Append(Convert.ToBase64String(content));
            soapRequest.Append("</t:Data>\r\n");
            soapRequest.Append("                </t:Item>\r\n");
            soapRequest.Append("            </m:Items>\r\n");
            soapRequest.Append("        </m:UploadItems>\r\n");
            soapRequest.Append("    </soap:Body>\r\n");

            soapRequest.Append("</soap:Envelope>");

            requeststring = soapRequest.ToString();

            soapRequest = null;

            if (CAlvaNoLog.isTrace)
            {
                CAlvaNoLog.WriteLogFile(string.Format("BuildUploadNewRequest: {0} - {1}", ExchangeVersion.Exchange2010_SP2.ToString(), CurFolder.UniqueId));
            }
            // At trace level the whole request, base64 payload included, is written to the log.
            if (CAlvaNoLog.isTrace)
            {
                CAlvaNoLog.WriteLogFile(requeststring);
            }
            return requeststring;
        }

        /// <summary>
        /// Returns the id of the created item, or null when none could be read from the response.
        /// </summary>
        public static ItemId UploadNew(ExchangeService service, FolderId CurFolder, byte[] content)
        {
            ItemId Id = null;
            
            HttpWebRequest oRequest = null;
            // Called outside the try block, so an exception while creating the request reaches the
            // caller.
            CreateHttpWebRequest(service, ref oRequest);

            try
            {
                string requeststring = BuildUploadNewRequest(service, CurFolder, content);

                //Write request to stream
                Byte[] bytes = System.Text.Encoding.UTF8.GetBytes(requeststring);
                // Must be the encoded byte count and must be set before the stream is opened; the
                // string length would be smaller whenever the text holds non-ASCII characters.
                oRequest.ContentLength = bytes.Length;

                using (Stream stream = oRequest.GetRequestStream())
                {
                    stream.Write(bytes, 0, bytes.Length);
                    stream.Flush();
                    stream.Close();
                }
                requeststring = null;
                bytes = null;
                using (HttpWebResponse oResponse = (HttpWebResponse)oRequest.GetResponse())
                {
                    //Read response
                    using (StreamReader oReader = new StreamReader(oResponse.GetResponseStream()))
                    {
                        string sResponseString = oReader.ReadToEnd();

                        // GetResponse throws a WebException for error statuses, so the else branch
                        // only sees non-OK codes that do not raise.
                        if (oResponse.StatusCode == HttpStatusCode.OK)
                        {
                            //Handle successful response
                            TextReader treader = new StringReader(sResponseString);

                            //Using read method of XmlDocument 
                            XmlDocument xmlDoc = new XmlDocument();
                            // With no resolver, the parser does not fetch external resources
                            // referenced in the response.
                            xmlDoc.XmlResolver = null;
                            xmlDoc.Load(treader);

                            // Reads the ItemId of the first response message, which suffices
                            // because one item is sent; an error response carries no ItemId and
                            // falls to the else branch.
                            XmlElement element = (XmlElement)xmlDoc.SelectSingleNode(
                                "s:Envelope/s:Body/m:UploadItemsResponse/m:ResponseMessages/m:UploadItemsResponseMessage/m:ItemId",
                                NamespaceManager);
                            if (element != null)
                            {
                                if (CAlvaNoLog.isTrace)
                                {
                                    CAlvaNoLog.WriteLogFile(string.Format("UploadNew, success:{0}", element.GetAttribute("Id")));
                                }
                                // Only the Id attribute is kept; any ChangeKey in the response is
                                // dropped.
                                Id = new ItemId(element.GetAttribute("Id"));
                            }
                            else
                            {
                                CAlvaNoLog.WriteLogFile(string.Format("UploadNew, unkown:{0}", sResponseString));
                            }
                            xmlDoc = null;
                            treader = null;
                        }
                        else
                        {
                            CAlvaNoLog.WriteLogFile(string.Format("UploadNew, failed:{0}", oResponse.StatusDescription));
                        }
                        oRequest = null;
                    }
                }
            }
            catch (Exception ex)
            {
                // Catches every failure inside the try, including XML parse errors and a null
                // impersonation id, so Id stays null.
                CAlvaNoLog.WriteLogFile(string.Format("UploadNew, error:{0}", ex.Message));
                // An HTTP error status comes with a response that holds the connection until closed.
                WebException webex = ex as WebException;
                if (webex != null && webex.Response != null)
                    webex.Response.Close();
            }

            return Id;
        }
    }
}
