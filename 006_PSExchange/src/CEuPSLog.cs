/*
 * Appends timestamped lines to eups.log in the application's base directory. It creates the file
 * when it is missing and empties it once it passes 5 MB, and it swallows every failure, so logging
 * never throws into callers.
 */
using System;
using System.IO;


namespace PSExchange
{
    class CEuPSLog
    {

        public static bool isTrace = false;

        /// <summary>
        /// Instance wrapper that adds a prefix to the message before logging it, e.g. "trace log:
        /// RunCmd-start".
        /// </summary>
        public void Trace(string traceType, string traceMessage)
        {
            WriteLogFile(string.Format("trace log: {0}-{1}", traceType, traceMessage));
        }

        //trace into local file
        public static void WriteLogFile(string input)
        {
            try
            {
                string logFile = AppDomain.CurrentDomain.BaseDirectory.ToString() + "\\" + "eups.log";

                FileInfo f = new FileInfo(logFile);

                if (!f.Exists)
                {
                    FileStream created = File.Create(logFile);
                    if (created != null)
                        created.Close();

                    f = new FileInfo(logFile);
                }
                else if (f.Length > 1024 * 1024 * 5)
                {
                    // Past 5 MB (5,242,880 bytes) the file is cut to zero length rather than
                    // rotated, so older entries are lost.
                    FileStream truncated = new FileStream(logFile, FileMode.Truncate, FileAccess.ReadWrite);
                    if (truncated != null)
                        truncated.Close();
                }

                using (FileStream fs = f.OpenWrite())
                {

                    StreamWriter w = new StreamWriter(fs);

                    // OpenWrite starts at offset 0 without truncating, so this seek is what makes
                    // the write append instead of overwrite.
                    w.BaseStream.Seek(0, SeekOrigin.End);
                    w.Write("{0}:{1}\r\n", DateTime.Now.ToString("HH:mm:ss yyyy-MM-dd"), input);

                    w.Flush();
                    w.Close();
                }
            }
            catch (Exception)
            {
            }
        }

    }
}
