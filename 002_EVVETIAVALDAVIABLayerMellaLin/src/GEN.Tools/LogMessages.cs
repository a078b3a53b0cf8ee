using System;
using System.Diagnostics;
using System.IO;

namespace EVVETIA.GEN.Tools
{
    /// <summary>
    /// Error log of one source. Each entry goes to Trace and is appended to the text file
    /// &lt;log name&gt;.log in the user's local application-data folder (on Linux
    /// ~/.local/share), so it can be read on any platform.
    /// </summary>
    public class LogMessages
    {
        private static readonly object padlock = new object();
        private string m_Source;
        private string m_LogFile;

        /// <summary>
        /// Entries go to the Application log.
        /// </summary>
        public LogMessages(string source) : this(source, "Application")
        {
        }

        public LogMessages(string source, string logName)
        {
            m_Source = source ?? string.Empty;
            string folder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            if (string.IsNullOrEmpty(folder))
                folder = Path.GetTempPath();
            m_LogFile = Path.Combine(folder, logName + ".log");
        }

        public void LogError(string message)
        {
            WriteEntry(message);
        }

        public void LogError(string message, Exception error)
        {
            WriteEntry(message + error);
        }

        /// <summary>
        /// A log file that cannot be written leaves the entry in Trace only; logging never throws
        /// into the code that reports an error.
        /// </summary>
        private void WriteEntry(string message)
        {
            string entry = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " ERROR [" + m_Source + "] " + message;
            Trace.WriteLine(entry);
            lock (padlock)
            {
                try
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(m_LogFile));
                    File.AppendAllText(m_LogFile, entry + Environment.NewLine);
                }
                catch (IOException)
                {
                }
                catch (UnauthorizedAccessException)
                {
                }
            }
        }
    }
}
