using System;
using System.Diagnostics;
using System.IO;

namespace Garvavia.Logging
{
    /// <summary>
    /// Appends each entry as one line (time, entry type, text) to its file.
    /// </summary>
    public class FileLog
    {
        private readonly string m_FilePath;

        public FileLog(string filePath)
        {
            m_FilePath = filePath;
        }

        public void WriteEntry(string entry, EventLogEntryType type)
        {
            lock (this)
            {
                File.AppendAllText(m_FilePath, String.Format("{0:yyyy-MM-dd HH:mm:ss}\t{1}\t{2}{3}", DateTime.Now, type, entry, Environment.NewLine));
            }
        }
    }
}
