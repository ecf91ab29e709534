using System;
using System.IO;
using System.Windows.Forms;

namespace Garvavia.GUI
{
    /// <summary>
    /// A read-only text box showing the last BytesToRead bytes of the file at FilePath. UpdateText
    /// reads them now; while LiveUpdate is true they are read again every UpdateTimeInMilliSecond.
    /// A missing file shows as empty.
    /// </summary>
    public class TextFileBox : TextBox
    {
        private readonly Timer m_UpdateTimer = new Timer { Interval = 1000 };

        public TextFileBox()
        {
            Multiline = true;
            ReadOnly = true;
            ScrollBars = ScrollBars.Both;
            m_UpdateTimer.Tick += (sender, e) => UpdateText();
        }

        public string FilePath { get; set; }

        public long BytesToRead { get; set; } = 8192;

        public bool LiveUpdate
        {
            get => m_UpdateTimer.Enabled;
            set => m_UpdateTimer.Enabled = value;
        }

        public int UpdateTimeInMilliSecond
        {
            get => m_UpdateTimer.Interval;
            set => m_UpdateTimer.Interval = value;
        }

        public void UpdateText()
        {
            if (string.IsNullOrEmpty(FilePath) || !File.Exists(FilePath))
            {
                Text = string.Empty;
                return;
            }

            // The file is shared for writing, since the log is still being written while it is shown.
            using (var stream = new FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
            {
                stream.Seek(Math.Max(0, stream.Length - BytesToRead), SeekOrigin.Begin);
                using (var reader = new StreamReader(stream))
                    Text = reader.ReadToEnd();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) m_UpdateTimer.Dispose();
            base.Dispose(disposing);
        }
    }
}
