/*
 * Appends timestamped lines to renvaZaErr.log, which lives in the application's base directory or,
 * when that path contains "x64", in the part of the path before the last "x64". The file is
 * emptied once it grows past 5 MB. Any exception raised while writing is caught and discarded, so
 * callers get no error.
 */
using System;
using System.IO;

namespace GalmeTo
{
    class CRenvaZaLog
    {
        public void Trace(String traceType, String traceMessage)
        {
            WriteLogFile(String.Format("trace log: {0}-{1}", traceType, traceMessage));
        }

        public static void WriteLogFile(String input)
        {
            try
            {
                string strLogPath = AppDomain.CurrentDomain.BaseDirectory;
                int idx = strLogPath.LastIndexOf("x64");
                if (-1 != idx )
                {
                    // Example: a base directory of "C:\app\x64\Release\" becomes "C:\app\", so the
                    // log sits above the build folder.
                    strLogPath = strLogPath.Remove(idx);
                }
                strLogPath += "renvaZaErr.log";
                var fileLocation = new FileInfo(strLogPath);
                if (!fileLocation.Exists)
                {
                    FileStream fs = File.Create(strLogPath);
                    if (fs != null)
                        fs.Close();
                    // Recreated so that this FileInfo reflects the file just made before OpenWrite
                    // is called on it.
                    fileLocation = new FileInfo(strLogPath);
                }
                else
                {
                    // The threshold is 5,242,880 bytes. Truncating empties the file, so logging
                    // starts over rather than rotating to a second file.
                    if (fileLocation.Length > 1024 * 1024 * 5)
                    {
                        FileStream fs = new FileStream(strLogPath, FileMode.Truncate, FileAccess.ReadWrite);
                        if (fs != null)
                            fs.Close();
                    }
                }
                using (FileStream fileStream = fileLocation.OpenWrite())
                {
                    var streamWriter = new StreamWriter(fileStream);
                    // OpenWrite starts at position 0 without truncating, so this seek is what
                    // makes the write an append instead of overwriting earlier lines.
                    streamWriter.BaseStream.Seek(0, SeekOrigin.End);
                    // Each line is the time, then the date, then two spaces and the message,
                    // ending in CRLF.
                    streamWriter.Write("{0}:  {1}\r\n", DateTime.Now.ToString("HH:mm:ss yyyy-MM-dd"), input);
                    streamWriter.Flush();
                    streamWriter.Close();
                }
            }
            catch (Exception )
            {
            }
        }

    }
}
