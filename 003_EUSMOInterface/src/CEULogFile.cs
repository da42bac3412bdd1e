/*
 * Writes a message to the console and appends it to SQLBk.Log in the current working directory,
 * opening and closing that file on each call.
 */
using System;
using System.IO;

namespace EUSMOInterface
{
    public class CEULogFile
    {
        public static void OutPutDebug(string s)
        {
            string logFileName = Environment.CurrentDirectory + "\\SQLBk.Log";
            TextWriter errLogFile = new StreamWriter(logFileName, true);
            Console.WriteLine(s);
            errLogFile.WriteLine(s);
            errLogFile.Flush();
            errLogFile.Close();
        }
    }
}
