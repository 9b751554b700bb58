// Stand-in for the maker's wyLog library: Write appends a line with the time, the type and the text to
// log.txt in the run directory.
using System;
using System.IO;

namespace wyLog
{
    public enum MsgType
    {
        Information
    }

    public class Log
    {
        private readonly string mPath = Path.Combine(Environment.CurrentDirectory, "log.txt");

        public void Write(string text, MsgType type)
        {
            lock (this)
            {
                File.AppendAllText(mPath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " " + type + " " + text + Environment.NewLine);
            }
        }
    }
}
