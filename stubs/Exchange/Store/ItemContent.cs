// Stand-in for Exchange's content conversion: the header fields Exchange reads from a mail's MIME
// when it is saved, and the MIME content it hands out for an item: a mail's MIME as stored, a MIME
// rendering of a task (HTML body and base64 attachments) and a vCard for a contact.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace ExchangeStandIn
{
    /// <summary>
    /// Turns stored items into bytes and reads bytes back into item properties. ReadMime reads the
    /// header block up to the first empty line: header names are matched case-insensitively, folded
    /// lines are joined, and only the first header of each name is stored. From those headers it
    /// sets the subject, the first sender, the To and Cc display lists and the sent and received
    /// times in UTC. The sent time falls back to the current time, and the received time, taken
    /// after the last ';' of the Received header, falls back to the sent time. Mime chooses its
    /// output by item class: a task becomes one HTML part plus base64 attachments read from the
    /// numbered Attachment properties, a contact becomes a vCard 3.0, and any other item gives its
    /// stored content or an empty array.
    /// </summary>
    public static class ItemContent
    {
        /// <summary>Fills subject, sender, recipients and dates of a mail from its MIME headers.</summary>
        public static void ReadMime(StoreItem item)
        {
            Dictionary<string, string> h = Headers(item.Content ?? new byte[0]);
            item["Subject"] = Header(h, "subject");
            string[] from = Addresses(Header(h, "from")).FirstOrDefault() ?? new string[] { null, null };
            item["From.Name"] = from[0];
            item["From.Address"] = from[1];
            item["DisplayTo"] = string.Join("; ", Addresses(Header(h, "to")).Select(a => a[0] ?? a[1]));
            item["DisplayCc"] = string.Join("; ", Addresses(Header(h, "cc")).Select(a => a[0] ?? a[1]));
            DateTime sent = Date(Header(h, "date")) ?? DateTime.UtcNow;
            string received = Header(h, "received");
            item["DateTimeSent"] = sent.ToString("o");
            item["DateTimeReceived"] = (Date(received.Substring(received.LastIndexOf(';') + 1)) ?? sent).ToString("o");
        }

        /// <summary>The MIME content Exchange gives for the item.</summary>
        public static byte[] Mime(StoreItem item)
        {
            if (item.ItemClass != null && item.ItemClass.StartsWith("IPM.Task"))
                return Encoding.UTF8.GetBytes(TaskMime(item));
            if (item.ItemClass != null && item.ItemClass.StartsWith("IPM.Contact"))
                return Encoding.UTF8.GetBytes(VCard(item));
            return item.Content ?? new byte[0];
        }

        static string TaskMime(StoreItem item)
        {
            const string boundary = "_000_standin_task_";
            StringBuilder s = new StringBuilder();
            s.Append("Subject: ").Append(item["Subject"]).Append("\r\n");
            s.Append("Date: ").Append(DateTime.Parse(item["DateTimeSent"] ?? DateTime.UtcNow.ToString("o"), null, DateTimeStyles.RoundtripKind).ToString("r")).Append("\r\n");
            s.Append("Content-Type: multipart/mixed;\r\n\tboundary=\"").Append(boundary).Append("\"\r\nMIME-Version: 1.0\r\n\r\n");
            string html = Regex.Replace(Regex.Replace((item["Body"] ?? "").Trim(), "^<html>", "", RegexOptions.IgnoreCase), "</html>$", "", RegexOptions.IgnoreCase);
            if (item["Body.Type"] != "HTML")
                html = "<body>\r\n" + System.Net.WebUtility.HtmlEncode(html) + "\r\n</body>";
            s.Append("--").Append(boundary).Append("\r\nContent-Type: text/html; charset=\"utf-8\"\r\nContent-Transfer-Encoding: 8bit\r\n\r\n");
            s.Append("<html>\r\n").Append(html.Trim()).Append("\r\n</html>\r\n\r\n");
            for (int i = 0; item["Attachment." + i + ".Name"] != null; i++)
            {
                string name = item["Attachment." + i + ".Name"], data = item["Attachment." + i + ".Data"];
                string quoted = name.All(c => c >= ' ' && c < 127 && c != '"') ? name : "=?utf-8?B?" + Convert.ToBase64String(Encoding.UTF8.GetBytes(name)) + "?=";
                s.Append("--").Append(boundary).Append("\r\nContent-Type: application/octet-stream; name=\"").Append(quoted).Append("\"\r\n");
                s.Append("Content-Disposition: attachment; filename=\"").Append(quoted).Append("\"; size=").Append(Convert.FromBase64String(data).Length).Append(";\r\n");
                s.Append("Content-Transfer-Encoding: base64\r\n\r\n");
                s.Append(Convert.ToBase64String(Convert.FromBase64String(data), Base64FormattingOptions.InsertLineBreaks)).Append("\r\n\r\n");
            }
            s.Append("--").Append(boundary).Append("--\r\n");
            return s.ToString();
        }

        static readonly string[,] phones = {
            { "BusinessPhone", "TEL;TYPE=WORK" }, { "BusinessPhone2", "TEL;TYPE=WORK" }, { "HomePhone", "TEL;TYPE=HOME" },
            { "HomePhone2", "TEL;TYPE=HOME" }, { "MobilePhone", "TEL;TYPE=CELL" }, { "OtherFax", "TEL;TYPE=FAX" },
            { "Pager", "TEL;TYPE=PAGER" }, { "CarPhone", "TEL;TYPE=CAR" }, { "OtherTelephone", "TEL;TYPE=VOICE" },
            { "HomeFax", "TEL;TYPE=HOME,FAX" }, { "BusinessFax", "TEL;TYPE=WORK,FAX" }, { "AssistantPhone", "X-MS-TEL;TYPE=ASSISTANT" },
            { "TtyTddPhone", "X-MS-TEL;TYPE=TTYTDD" }, { "Callback", "X-MS-TEL;TYPE=CALLBACK" }, { "RadioPhone", "X-MS-TEL;TYPE=RADIO" },
            { "CompanyMainPhone", "X-MS-TEL;TYPE=COMPANY" }, { "Telex", "EMAIL;TYPE=TLX" } };

        /// <summary>A contact's name as Exchange composes it: given, middle and surname.</summary>
        public static string FullName(StoreItem c)
        {
            return string.Join(" ", new[] { c["GivenName"], c["MiddleName"], c["Surname"] }.Where(x => !string.IsNullOrEmpty(x)));
        }

        static string VCard(StoreItem c)
        {
            StringBuilder s = new StringBuilder("BEGIN:VCARD\r\nVERSION:3.0\r\n");
            Action<string, string> line = (key, value) => { if (!string.IsNullOrEmpty(value)) s.Append(key).Append(':').Append(value).Append("\r\n"); };
            Func<string, string> date = p => c[p] == null ? null : DateTime.Parse(c[p], null, DateTimeStyles.RoundtripKind).ToString("yyyy-MM-dd");
            s.Append("N:").Append(c["Surname"]).Append(';').Append(c["GivenName"]).Append(';').Append(c["MiddleName"]).Append(';')
                .Append(c["Profession"]).Append(';').Append(c["Generation"]).Append("\r\n");
            line("FN", FullName(c));
            line("ORG", c["CompanyName"] == null ? null : c["CompanyName"] + ";");
            line("TITLE", c["JobTitle"]);
            line("NICKNAME", c["NickName"]);
            for (int i = 1; i <= 3; i++)
                line("EMAIL;TYPE=INTERNET", c["Email.EmailAddress" + i]);
            foreach (string[] a in new[] { new[] { "Business", "WORK" }, new[] { "Home", "HOME" }, new[] { "Other", "POSTAL" } })
            {
                string[] parts = new[] { "Street", "City", "State", "PostalCode", "CountryOrRegion" }.Select(p => c["Address." + a[0] + "." + p] ?? "").ToArray();
                if (parts.Any(p => p.Length > 0))
                    line("ADR;TYPE=" + a[1], ";;" + string.Join(";", parts));
            }
            for (int i = 0; i < phones.GetLength(0); i++)
                line(phones[i, 1], c["Phone." + phones[i, 0]]);
            line("X-MS-IMADDRESS", c["Im.ImAddress1"]);
            line("X-MS-SPOUSE;TYPE=N", c["SpouseName"]);
            line("X-MS-MANAGER;TYPE=N", c["Manager"]);
            line("URL;TYPE=WORK", c["BusinessHomePage"]);
            line("BDAY;VALUE=DATE", date("Birthday"));
            line("X-MS-ANNIVERSARY;VALUE=DATE", date("WeddingAnniversary"));
            return s.Append("END:VCARD\r\n").ToString();
        }

        static Dictionary<string, string> Headers(byte[] mime)
        {
            Dictionary<string, string> h = new Dictionary<string, string>();
            string last = null;
            foreach (string l in Encoding.UTF8.GetString(mime).Split(new[] { "\r\n", "\n" }, StringSplitOptions.None))
            {
                if (l.Length == 0)
                    break;
                if ((l[0] == ' ' || l[0] == '\t') && last != null)
                    h[last] += " " + l.Trim();
                else if (l.IndexOf(':') > 0 && !h.ContainsKey(last = l.Substring(0, l.IndexOf(':')).Trim().ToLowerInvariant()))
                    h[last] = l.Substring(l.IndexOf(':') + 1).Trim();
                else if (l.IndexOf(':') <= 0)
                    last = null;
            }
            return h;
        }

        static string Header(Dictionary<string, string> h, string name)
        {
            return h.ContainsKey(name) ? h[name] : "";
        }

        /// <summary>Each address of a header as { display name or null, address }.</summary>
        static IEnumerable<string[]> Addresses(string header)
        {
            foreach (Match m in Regex.Matches(header, "\\s*(?:\"?([^\"<,]*?)\"?\\s*<([^>]*)>|([^,<>\\s]+))\\s*(,|$)"))
            {
                if (m.Groups[2].Success)
                    yield return new[] { m.Groups[1].Value.Length > 0 ? m.Groups[1].Value : null, m.Groups[2].Value };
                else
                    yield return new[] { null, m.Groups[3].Value };
            }
        }

        static DateTime? Date(string value)
        {
            string v = Regex.Replace(Regex.Replace(value ?? "", @"\([^)]*\)", ""), @"\s([+-]\d\d)(\d\d)\s*$", " $1:$2").Trim();
            DateTimeOffset d;
            if (DateTimeOffset.TryParseExact(v, new[] { "ddd, d MMM yyyy HH:mm:ss zzz", "d MMM yyyy HH:mm:ss zzz", "ddd, d MMM yyyy HH:mm zzz" },
                CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out d) || DateTimeOffset.TryParse(v, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out d))
                return d.UtcDateTime;
            return null;
        }
    }
}
