/*
 * Read-only COM-visible view over the rows that RunCmd produces, each row mapping a property name
 * to a string value. Clients can count the rows, fetch one value, or get a whole row as delimited
 * text. Lookups that are out of range or use a missing key return an empty string instead of
 * throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;

namespace PSExchange
{

    [ComVisible(true)]
    [Guid("94939C8C-17EF-47B6-8AF4-85C546C90A15")]
    public class DataCollection
    {
        List<Dictionary<string, string>> data;

        public DataCollection(ref List<Dictionary<string, string>> dataorg)
        {
            // Keeps the caller's list itself, not a copy, so later changes to that list show
            // through.
            data = dataorg;
        }


        public long Count()
        {
            if (data != null)
                return data.Count;
            return 0;
        }

        public string GetByKeyInLine(int nIndex, string key)
        {
            if (data != null && nIndex < data.Count)
            {
                if (data[nIndex].ContainsKey(key))
                    return data[nIndex][key];
            }
            return "";
        }

        public string GetLine(int nIndex)
        {
            if (data != null && nIndex >= 0 && nIndex < data.Count)
            {
                StringBuilder sb = new StringBuilder();
                if (sb != null)
                {
                    // Writes each pair as key:value followed by '|', in the dictionary's
                    // enumeration order, so a row {Name=a, Alias=b} becomes "Name:a|Alias:b|" with
                    // a trailing separator.
                    foreach (KeyValuePair<string, string> kv in data[nIndex])
                    {
                        sb.Append(kv.Key);
                        sb.Append(':');
                        sb.Append(kv.Value);
                        sb.Append("|");
                    }
                    string pMessage = sb.ToString();
                    sb = null;
                    return pMessage;
                }
            }
            return "";
        }


    }
}
