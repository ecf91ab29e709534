/*
 * Lists the entries of one Windows event log whose Source equals the watched log's Source, newest
 * first, with each row coloured by entry type, and shows the selected entry's details in a
 * read-only text box. SelectLog replaces the watched EventLog, attaches the EntryWritten handler,
 * clears the read flag and starts the background read. The Load handler starts the same read when
 * none has run. The worker walks the entries from the highest index down and adds each matching
 * one through InvokeOnRequired. Entries written later are inserted at the top, and a selected
 * row's EventLogEntry, kept in its Tag, fills the details box.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;

namespace Garvavia.GUI.ComponentServices
{
    public partial class EventLogViewer : UserControl
    {
        private delegate void EntryWrittenInvoker(object sender, EntryWrittenEventArgs e);
        public delegate void LogBeforeClearedHandler(object sender, EventArgs e);
        /// <summary>
        /// Set only after the worker has read the whole log without an exception, and cleared by
        /// SelectLog, so a failed read leaves it false and the next UpdateEventInfoListView call
        /// reads again.
        /// </summary>
        private bool m_LogReadFlag;

        /// <summary>
        /// Starts as an empty EventLog so the properties and Dispose have an instance before any
        /// SelectLog; SelectLog disposes it before replacing it.
        /// </summary>
        private EventLog m_WatchedEventLog = new EventLog();
        public EventLogViewer()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Selects the given source in the local Application log and starts reading it at once.
        /// </summary>
        public EventLogViewer(string logSource)
        {
            InitializeComponent();
            SelectLog(logSource);
        }

        /// <summary>
        /// These setters only forward to the watched log; they neither reload the list nor reattach
        /// the EntryWritten handler.
        /// </summary>
        public string EventLogSource
        {
            get { return m_WatchedEventLog.Source; }
            set { m_WatchedEventLog.Source = value; }
        }

        public string EventLogName
        {
            get { return m_WatchedEventLog.Log; }
            set { m_WatchedEventLog.Log = value; }
        }

        public string EventLogMachineName
        {
            get { return m_WatchedEventLog.MachineName; }
            set { m_WatchedEventLog.MachineName = value; }
        }

        public void SelectLog(string logName, string machineName, string logSource)
        {
            m_WatchedEventLog.Dispose();
            m_WatchedEventLog = new EventLog(logName, machineName, logSource);
            // The handler is attached before EnableRaisingEvents is set, and the flag is cleared
            // so the busy check below is the only thing that can skip the reload.
            m_WatchedEventLog.EntryWritten += WatchedEventLog_EntryWritten;
            m_WatchedEventLog.EnableRaisingEvents = true;
            m_LogReadFlag = false;
            UpdateEventInfoListView();
        }


        public void SelectLog(string logSource)
        {
            SelectLog(
                "Application",
                Environment.MachineName,
                logSource
                );
        }

        private void UpdateEventInfoListView()
        {
            // Skips reloading while a read is running or after the selected log was read, so the
            // Load handler does not repeat the read started by the constructor's SelectLog.
            if (EventLogBackgroundWorker.IsBusy || m_LogReadFlag)
                return;
            // Both are cleared before the worker starts so no rows or details from the previous
            // log remain.
            EventInfoListView.Items.Clear();
            EventDetailsRichTextBox.Clear();
            EventLogBackgroundWorker.RunWorkerAsync();
        }

        private static ListViewItem CreateListViewEntry(EventLogEntry entry)
        {
            // Keeps the text before the first '.', then cuts it to 30 characters: a first sentence
            // of 45 characters becomes its first 30 plus "...", while one of 28 stays whole.
            var entryMessage = entry.Message;
            if (entryMessage.Contains("."))
                entryMessage = entryMessage.Split('.')[0];
            if (entryMessage.Length > 30)
                entryMessage = entryMessage.Substring(0, 30) + "...";
            var item = new ListViewItem(new[] {entryMessage, entry.TimeGenerated.ToShortDateString()});

            if (entry.EntryType == EventLogEntryType.Error)
                item.BackColor = Color.LightPink;

            if (entry.EntryType == EventLogEntryType.Warning)
                item.BackColor = Color.LightYellow;

            // Error, Warning and Information rows get these colours; any other entry type keeps
            // the default background.
            if (entry.EntryType == EventLogEntryType.Information)
                item.BackColor = Color.LightSteelBlue;
            item.Tag = entry;
            return item;
        }

        private void WatchedEventLog_EntryWritten(object sender, EntryWrittenEventArgs e)
        {
            this.InvokeOnRequired(() =>
            {
                // Applies the same Source filter as the initial read; index 0 keeps the newest
                // entry on top.
                if (e.Entry.Source != m_WatchedEventLog.Source)
                    return;
                var item = CreateListViewEntry(e.Entry);
                EventInfoListView.Items.Insert(0, item);
            });
        }

        private void EventInfoListView_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
        {
            if (!e.IsSelected)
            {
                EventDetailsRichTextBox.Text = string.Empty;
                return;
            }
            // Every row comes from CreateListViewEntry, so its Tag holds the entry.
            var entry = e.Item.Tag as EventLogEntry;
            SetEventDetailsText(entry);
        }

        private void SetEventDetailsText(EventLogEntry entry)
        {
            // The format string takes TimeGenerated as {0}, TimeWritten as {1} and Message as {2}.
            EventDetailsRichTextBox.Text = string.Format(Resources.EventDetailsMessage,
                entry.TimeGenerated, entry.TimeWritten, entry.Message);
        }

        /// <summary>
        /// With the parameterless constructor, this is where the first read starts.
        /// </summary>
        private void EventLogViewer_Load(object sender, EventArgs e)
        {
            UpdateEventInfoListView();
        }

        private void AddEntry(EventLogEntry entry)
        {
            var item = CreateListViewEntry(entry);

            // Appending works because the worker supplies entries newest first.
            EventInfoListView.Items.Add(item);
        }

        private void EventLogBackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                for (var i = m_WatchedEventLog.Entries.Count - 1; i >= 0; i--)
                {
                    // Declared inside the loop, so each queued lambda captures its own entry.
                    var entry = m_WatchedEventLog.Entries[i];
                    if (entry.Source != m_WatchedEventLog.Source)
                        continue;
                    this.InvokeOnRequired(() => { AddEntry(entry); });
                }
                m_LogReadFlag = true;
            }
            catch (Exception ex)
            {
                // Shows why the list is empty or cut short.
                this.InvokeOnRequired(() => { EventDetailsRichTextBox.Text = ex.Message; });
            }
        }
    }
}
