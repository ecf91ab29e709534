using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Garvavia.GUI;

namespace GarvaviaControls
{
    /// <summary>
    /// A few Garvavia.GUI controls on one form: an address box that checks 127.0.0.1, a progress bar
    /// with its percentage painted over it, and a file box following a log that this program writes.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            var log = Path.Combine(Path.GetTempPath(), "GarvaviaControls.log");
            File.WriteAllText(log, "");
            var address = new PingAddressBox { Location = new Point(10, 10), Width = 360 };
            var progress = new ProgressBarWithCaption { Location = new Point(10, 40), Size = new Size(360, 24) };
            var logBox = new TextFileBox
            {
                Location = new Point(10, 74), Size = new Size(360, 150), FilePath = log,
                BytesToRead = 2048, UpdateTimeInMilliSecond = 500, LiveUpdate = true
            };
            var timer = new Timer { Interval = 500, Enabled = true };
            timer.Tick += (sender, e) =>
            {
                progress.Value = (progress.Value + 5) % (progress.Maximum + 1);
                File.AppendAllText(log, $"{DateTime.Now:T} progress {progress.Value}{Environment.NewLine}");
            };
            var form = new Form { Text = "Garvavia controls", ClientSize = new Size(380, 234) };
            form.Controls.AddRange(new Control[] { address, progress, logBox });
            address.Text = "127.0.0.1";
            Application.Run(form);
        }
    }
}
