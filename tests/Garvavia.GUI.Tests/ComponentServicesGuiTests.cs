/*
 * Tests the component-services controls against local substitutes: an event store in a temporary
 * directory, a MonoServiceController for services that are missing or driven by a lock file, and
 * in-memory bitmaps. Each test shows its control on a real form through Ui, then pumps messages
 * with Ui.Until until the control's background work becomes visible. The finally blocks restore
 * the environment and delete the sources and files, even when an assertion fails.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Garvavia.GUI.ComponentServices;
using ServiceControlManager;
using Xunit;

namespace Garvavia.GUI.Tests
{
    public class ComponentServicesGuiTests
    {
        [Fact]
        public void EventLogViewer_ListsTheSourceNewestFirstAddsNewEntriesOnTopAndSwitchesSource()
        {
            // A fresh GUID-named directory keeps these sources and entries apart from any real log
            // and from other runs. The previous value is kept so it can be restored.
            var store = Path.Combine(Path.GetTempPath(), "GarvaviaGuiEventLog" + Guid.NewGuid().ToString("N"));
            var previous = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE");
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + store);
            string source = "GarvaviaGuiTest", other = "GarvaviaGuiOther";
            try
            {
                EventLog.CreateEventSource(source, "Application");
                EventLog.CreateEventSource(other, "Application");
                // One of the four entries belongs to the other source, so a viewer that filters by
                // source must list three.
                EventLog.WriteEntry(source, "Service started. Listening", EventLogEntryType.Information);
                EventLog.WriteEntry(other, "Not for this viewer", EventLogEntryType.Information);
                EventLog.WriteEntry(source, "Licence file missing", EventLogEntryType.Warning);
                EventLog.WriteEntry(source, "A very long error message that goes on", EventLogEntryType.Error);

                var viewer = new EventLogViewer(source);
                using (Ui.Show(viewer))
                {
                    var list = viewer.Controls.OfType<ListView>().Single();
                    var details = viewer.Controls.OfType<RichTextBox>().Single();
                    Ui.Until(() => list.Items.Count == 3);
                    // The expected titles are newest first and shortened. Text after the first ".
                    // " is dropped, so "Service started. Listening" becomes "Service started". The
                    // 38-character message keeps its first 30 characters plus "...".
                    Assert.Equal(new[] { "A very long error message that...", "Licence file missing", "Service started" },
                                 list.Items.Cast<ListViewItem>().Select(item => item.Text));
                    // The colour follows the entry type: Error is pink, Warning yellow and
                    // Information steel blue.
                    Assert.Equal(new[] { Color.LightPink, Color.LightYellow, Color.LightSteelBlue },
                                 list.Items.Cast<ListViewItem>().Select(item => item.BackColor));

                    // The item's Tag holds its EventLogEntry, which gives the exact times the
                    // details text must show.
                    var entry = (EventLogEntry)list.Items[1].Tag;
                    list.Items[1].Selected = true;
                    Ui.Until(() => details.Text != "");
                    // The details are the generated time, the written time, a blank line and the
                    // full message. Line endings are normalised because the box may return \r\n.
                    Assert.Equal($"Generated: {entry.TimeGenerated}\nWritten: {entry.TimeWritten}\n\nLicence file missing",
                                 details.Text.Replace("\r\n", "\n"));

                    EventLog.WriteEntry(other, "Still not for this viewer", EventLogEntryType.Error);
                    EventLog.WriteEntry(source, "Stopped. Bye", EventLogEntryType.Information);
                    // The new entry must appear on top. The count of four shows that the Error
                    // entry written to the other source was left out again.
                    Ui.Until(() => list.Items.Count == 4 && list.Items[0].Text == "Stopped");

                    viewer.SelectLog(other);
                    // After switching, only the other source's two entries remain, newest first.
                    // Neither contains a ". ", so neither is shortened.
                    Ui.Until(() => list.Items.Count == 2);
                    Assert.Equal(new[] { "Still not for this viewer", "Not for this viewer" },
                                 list.Items.Cast<ListViewItem>().Select(item => item.Text));
                }
            }
            finally
            {
                // The sources are deleted before the variable is restored, so the deletion acts on
                // the temporary store.
                foreach (var name in new[] { source, other })
                    if (EventLog.SourceExists(name)) EventLog.DeleteEventSource(name);
                Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", previous);
                if (Directory.Exists(store)) Directory.Delete(store, true);
            }
        }

        [Fact]
        public void ServiceTrayIcon_ShowsTheUninstalledViewForAMissingService()
        {
            // Mono's ServiceController cannot refresh, so the service-manager stand-in answers.
            var name = "GvNoSvc" + Guid.NewGuid().ToString("N").Substring(0, 8);
            // The random name cannot match an installed service, and MonoServiceController reports
            // a name with no ImagePath under its services registry key as not installed.
            using (var tray = new ServiceTrayIcon { ServiceName = name, ServiceController = new MonoServiceController(name) })
            {
                // The NotifyIcon is private; reading it by reflection lets the test check the menu
                // and icon that are actually shown.
                var notifyIcon = Ui.Field<NotifyIcon>(tray, "m_CurrentTrayIcon");
                tray.Enabled = true;
                Assert.Equal(ServiceTrayIcon.ServiceStatus.ServiceUninstalled, tray.ServiceCurrentStatus);
                Assert.Equal(name + " is not installed.", tray.Text);
                Assert.Same(tray.UninstalledTrayMenu, notifyIcon.ContextMenu);
                var icon = Icon.FromHandle(new Bitmap(16, 16).GetHicon());
                // Setting the uninstalled icon while the tray is in that state must update the
                // live NotifyIcon straight away.
                tray.ServiceUninstalledIcon = icon;
                Assert.Same(icon, notifyIcon.Icon);
                tray.Text = "FLM";
                tray.Visible = true;
                Assert.Equal("FLM", tray.Text);
                // An empty Text gives the generated status message back, as the next assertion
                // shows.
                tray.Text = "";
                tray.Visible = true;
                Assert.Equal(name + " is not installed.", tray.Text);
                tray.Enabled = false;
            }
        }

        [Fact]
        public void ServiceStatusChangingForm_ClosesAtOnceWithoutAWaitCall()
        {
            using (var form = new ServiceStatusChangingForm("Starting the service", "Service", null))
            {
                var clock = Stopwatch.StartNew();
                // Should the form stay open, the watchdog ends the dialog after 30 s.
                using (new System.Threading.Timer(state => form.BeginInvoke(new MethodInvoker(form.Close)), null, 30000, Timeout.Infinite))
                    form.ShowDialog();
                // Finishing under 20 s shows the form closed by itself and not through the 30 s
                // watchdog.
                Assert.True(clock.Elapsed < TimeSpan.FromSeconds(20));
                // The second constructor argument becomes the caption.
                Assert.Equal("Service", form.Text);
            }
        }

        [Fact]
        public void ServiceStatusChangingForm_ShowsWhileTheServiceIsStarting()
        {
            var name = "GvSlowSvc" + Guid.NewGuid().ToString("N").Substring(0, 8);
            // This is the path MonoServiceController derives for the name. The name has no spaces,
            // so no underscores replace anything.
            var lockFile = Path.Combine(Path.GetTempPath(), name + ".lock");
            try
            {
                var shownBeforeRunning = false;
                using (var form = new ServiceStatusChangingForm("Starting the service", "Service", new MonoServiceController(name)) { WaitCall = () => { } })
                {
                    // The timer writes the lock file 2 s later, so this stays true only if the
                    // dialog appeared while the controller still read Stopped.
                    form.Shown += (sender, e) => shownBeforeRunning = !File.Exists(lockFile);
                    // The service runs 2 s after the start call: its host's lock file then names a live process.
                    using (new System.Threading.Timer(state => File.WriteAllText(lockFile, Process.GetCurrentProcess().Id.ToString()), null, 2000, Timeout.Infinite))
                        form.ShowDialog();
                    Assert.True(shownBeforeRunning);
                }
            }
            finally
            {
                // The lock file names a live pid, so it must go even when the dialog or an
                // assertion fails.
                File.Delete(lockFile);
            }
        }

        [Fact]
        public void GreyImageMethods_GreyTheImageAndTheIconAndTurnBlackToGray()
        {
            // The three pixels are red, exact black and a near-black that BlackToGray must not
            // touch.
            var image = new Bitmap(3, 1);
            image.SetPixel(0, 0, Color.Red);
            image.SetPixel(1, 0, Color.Black);
            image.SetPixel(2, 0, Color.FromArgb(10, 10, 10));

            var grey = GreyImageMethods.CreateGreyImage(image).GetPixel(0, 0);
            // The red pixel must become opaque with equal channels. The 74–79 range allows for
            // rounding in the grey level.
            Assert.Equal(255, grey.A);
            Assert.InRange(grey.R, 74, 79);
            Assert.True(grey.R == grey.G && grey.G == grey.B);

            var red = new Bitmap(16, 16);
            using (var graphics = Graphics.FromImage(red)) graphics.Clear(Color.Red);
            // The centre pixel of the 16×16 icon is read, away from its edges.
            var disabled = GreyImageMethods.CreateDisabledIcon(Icon.FromHandle(red.GetHicon())).ToBitmap().GetPixel(8, 8);
            Assert.InRange(disabled.R, 74, 79);
            Assert.True(disabled.R == disabled.G && disabled.G == disabled.B);

            var gray = (Bitmap)GreyImageMethods.BlackToGray(image);
            // Only exact black becomes Gray. The near-black and red pixels keep their values, and
            // the last line shows that the source image was left unchanged.
            Assert.Equal(Color.Gray.ToArgb(), gray.GetPixel(1, 0).ToArgb());
            Assert.Equal(Color.FromArgb(10, 10, 10).ToArgb(), gray.GetPixel(2, 0).ToArgb());
            Assert.Equal(Color.Red.ToArgb(), gray.GetPixel(0, 0).ToArgb());
            Assert.Equal(Color.Black.ToArgb(), image.GetPixel(1, 0).ToArgb());
        }
    }
}
