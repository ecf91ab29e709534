using System.Collections.Generic;

namespace Garvavia.Logging
{
    /// <summary>
    /// Holds the program's logs under keys; the main text log stands under MainTextLogKey.
    /// </summary>
    public class LogSystem
    {
        public const string MainTextLogKey = "MainTextLog";

        private readonly Dictionary<string, FileLog> m_Logs = new Dictionary<string, FileLog>();

        public void AddLog(string key, FileLog log)
        {
            lock (m_Logs)
            {
                m_Logs[key] = log;
            }
        }

        public FileLog this[string key]
        {
            get
            {
                lock (m_Logs)
                {
                    return m_Logs[key];
                }
            }
        }
    }
}
