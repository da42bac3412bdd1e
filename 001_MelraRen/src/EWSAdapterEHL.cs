/*
 * Holds shared helpers for the EWS adapter: a log writer that also serves as the EWS trace
 * listener, a small id record read from a JSON-like attribute string, and the mappings between
 * Exchange folder classes, item classes and the managed API's item and folder types. The log
 * writer appends one timestamped line per call to a file beside the application and empties that
 * file once it grows past 5 MB.
 */
using System;
using System.Collections.Generic;
using System.Xml.Schema;
using Microsoft.Exchange.WebServices.Data;
using System.IO;


namespace MelraRen
{
    /// <summary>
    /// Trace listner for ews
    /// </summary>
    class CAlvaNoLog : ITraceListener
    {
        public static bool isTrace = false; 
        // trace event implementation
        // <summary>
        /// Handles the Trace event of the Service control.
        /// </summary>
        /// <param name="traceType">The trace type.</param>
        /// <param name="traceMessage">The trace message.</param>
        public void Trace(string traceType, string traceMessage)
        {
            CAlvaNoLog.WriteLogFile(string.Format("trace log: {0}-{1}", traceType, traceMessage));
        }

        /// <summary>
        /// Any failure while writing, such as a locked or unwritable file, is swallowed, so logging
        /// never throws to its caller.
        /// </summary>
        public static void WriteLogFile(String input)
        {
            try
            {
                string strFile = AppDomain.CurrentDomain.BaseDirectory + "\\alvano.log";
                FileInfo file = new FileInfo(strFile);

                if (file.Exists == false)
                {
                    FileStream fs = File.Create(strFile);
                    if (fs != null)
                        fs.Close();

                    file = new FileInfo(strFile);
                }
                else
                {
                    // 5 * 1048576 bytes is 5 MB; past that the file is truncated to zero length,
                    // so older lines are discarded rather than kept in another file.
                    if (file.Length > 5 * 1048576)
                    {
                        FileStream fs = new FileStream(strFile, FileMode.Truncate, FileAccess.ReadWrite);
                        if (fs != null)
                            fs.Close();
                    }
                }

                // OpenWrite opens at offset 0 without truncating, so the writer seeks to the end
                // to append instead of overwriting existing lines.
                using (FileStream fs = file.OpenWrite())
                {
                    StreamWriter writer = new StreamWriter(fs);

                    writer.BaseStream.Seek(0, SeekOrigin.End);
                    // Each line starts with the local time as hours, minutes and seconds, followed
                    // by year, month and day, then a colon and the message.
                    writer.Write("{0}:{1}\r\n", DateTime.Now.ToString("HH:mm:ss yyyy-MM-dd"), input);
                    writer.Flush();
                    writer.Close();
                }
            }
            catch (System.Exception)
            {
            }
        }
    }

    /// <summary>
    /// Id struct from server;
    /// name  - for distinguishing items in one array, eg: EWSID
    /// </summary>
    public class EuEWSID
    {
        public string name;			// key word, eg : EWSID

        /// <summary>
        /// The string overload parses the text with CJsonSim and hands the result to the object
        /// overload; a missing "name" key gives an empty name.
        /// </summary>
        public static EuEWSID FromAtrributes(string attributes)
        {
            CJsonSim jsonsim = new CJsonSim(attributes);
            return FromAtrributes(jsonsim);
        }
        public static EuEWSID FromAtrributes(CJsonSim jsonsim)
        {
            EuEWSID id = new EuEWSID();
            id.name = jsonsim["name"];
            return id;
        }
    }

    class EuObjBuilder
    {
        /// <summary>
        /// Maps a folder class to the item class its items carry; any unrecognised folder class,
        /// including null, falls back to the mail item class.
        /// </summary>
        public static String ItemClassFromFolder(String folderclass)
        {
            if (folderclass == "IPF.Note")
                return "IPM.Note";
            else if (folderclass == "IPF.Task")
                return "IPM.Task";
            else if (folderclass == "IPF.Appointment")
                return "IPM.Appointment";
            else if (folderclass == "IPF.Contact")
                return "IPM.Contact";
            else
                return "IPM.Note";
        }
        public static String ItemClass(Item item)
        {
            if (item is EmailMessage)
                return "IPM.Note";
            else if (item is Task)
                return "IPM.Task";
            else if (item is Appointment)
                return "IPM.Appointment";
            else if (item is Contact)
                return "IPM.Contact";
            else
                return "IPM.Note";
        }
        /// <summary>
        /// objclass picks the managed item type, and ItemClass is then set to objclass itself, so
        /// an unlisted class string ends up on an EmailMessage with its exact text kept.
        /// </summary>
        public static Item NewItem(String objclass, String folderclass, ExchangeService service)
        {
            Item item = null;
            if (objclass == "IPM.Task")
                item =  new Task(service);
            else if (objclass == "IPM.Appointment")
                item =  new Appointment(service);
            else if (objclass == "IPM.Contact")
                item =  new Contact(service);
            else
                item =  new EmailMessage(service);

            item.ItemClass = objclass;
            return item;
        }
        public static String FolderClass(Folder folder)
        {
            if (folder is TasksFolder)
                return "IPF.Task";
            else if (folder is CalendarFolder)
                return "IPF.Appointment";
            else if (folder is ContactsFolder)
                return "IPF.Contact";
            else
                return "IPF.Note";
        }
        /// <summary>
        /// An unrecognised folder class gives a plain Folder, which FolderClass maps back to
        /// IPF.Note.
        /// </summary>
        public static Folder NewFolder(string objclass, ExchangeService service)
        {
            if (objclass == "IPF.Task")
                return new TasksFolder(service);
            else if (objclass == "IPF.Appointment")
                return new CalendarFolder(service);
            else if (objclass == "IPF.Contact")
                return new ContactsFolder(service);

            return new Folder(service);
        }
    }
}
