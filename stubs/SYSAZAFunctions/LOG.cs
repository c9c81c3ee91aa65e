// Stand-in for the maker's log helper library SYSAZAFunctions (not to be had): only the member
// KeyinWindow calls, LOG.WriteLog, which appends a time-stamped line to LOG.txt beside the program.
using System;
using System.IO;

namespace SYSAZAFunctions
{
    public class LOG
    {
        private static readonly object sync = new object();

        public void WriteLog(string sLOG)
        {
            lock (sync)
            {
                File.AppendAllText(AppDomain.CurrentDomain.BaseDirectory + "LOG.txt",
                    DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") + " " + sLOG + Environment.NewLine);
            }
        }
    }
}
