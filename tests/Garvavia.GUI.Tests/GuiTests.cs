/*
 * Tests the general controls on shown forms: the ping address box, HighlightTextBox, TextFileBox,
 * ProgressBarWithCaption, the zero-padding numeric box and the TabControl extension methods. The
 * ping-box tests run a local HttpListener whose paths give fixed answers. They read results only
 * from the tooltip on the box's private status picture and from its m_AsyncTask, both reached by
 * reflection. Where a result must be held back or never arrive, the tests pump messages for a
 * fixed time with Ui.Until before they assert.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Xunit;

namespace Garvavia.GUI.Tests
{
    public class GuiTests
    {
        /// <summary>An HTTP listener on 127.0.0.1 and a free port: /ok/ answers 200, /slow/ 404 after 5 s, anything else 404.</summary>
        sealed class Server : IDisposable
        {
            readonly HttpListener m_Listener = new HttpListener();
            public readonly string Url;
            /// <summary>
            /// Only the listener thread changes this, through Interlocked; the test thread reads
            /// it.
            /// </summary>
            public int Requests;

            public Server()
            {
                // Binding to port 0 lets the system pick a free port. It is released before
                // HttpListener claims the same number.
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                Url = $"http://127.0.0.1:{((IPEndPoint)probe.LocalEndpoint).Port}/";
                probe.Stop();
                m_Listener.Prefixes.Add(Url);
                m_Listener.Start();
                // One background thread answers requests one at a time, so a /slow/ request holds
                // up any behind it. Being a background thread, it does not keep the process alive.
                new Thread(() =>
                {
                    // Closing the listener makes GetContext throw, and the catch ends the thread
                    // quietly.
                    try
                    {
                        while (true)
                        {
                            var context = m_Listener.GetContext();
                            if (context.Request.Url.AbsolutePath == "/slow/") Thread.Sleep(5000);
                            // The count rises only after the 5 s sleep, so a /slow/ request counts
                            // just before its answer goes out.
                            Interlocked.Increment(ref Requests);
                            context.Response.StatusCode = context.Request.Url.AbsolutePath == "/ok/" ? 200 : 404;
                            context.Response.Close();
                        }
                    }
                    catch (Exception) { }
                }) { IsBackground = true }.Start();
            }

            public void Dispose() => m_Listener.Close();
        }

        /// <summary>
        /// An empty tip means the box has shown neither a result nor a waiting message.
        /// </summary>
        static string Tip(PingAddressBox box) =>
            Ui.Field<ToolTip>(box, "StatusToolTip").GetToolTip(Ui.Field<PictureBox>(box, "StatusPictureBox"));

        /// <summary>
        /// The boxes are stacked 25 pixels apart and 600 wide, so they fit on the 700×500 form from
        /// Ui.Show.
        /// </summary>
        static PingAddressBox[] Boxes(int count) =>
            Enumerable.Range(0, count).Select(i => new PingAddressBox { Location = new Point(0, 25 * i), Width = 600 }).ToArray();

        [Fact]
        public void PingAddressBox_ChecksFilePingAndHttpAfterTypingPauses()
        {
            var file = Path.GetTempFileName();
            using (var server = new Server())
            {
                var texts = new[] { "the log", "127.0.0.1", server.Url + "ok/", server.Url + "missing/", "nosuchhost.invalid" };
                var boxes = Boxes(texts.Length);
                // DoneTyping can replace the text that is checked. Here "the log" is checked as
                // the temporary file, which GetTempFileName has created, and other texts pass
                // through unchanged.
                boxes[0].DoneTyping += (sender, text) => text == "the log" ? file : text;
                using (Ui.Show(boxes))
                {
                    for (var i = 0; i < texts.Length; i++) boxes[i].Text = texts[i];
                    var clock = Stopwatch.StartNew();
                    Ui.Until(() => clock.ElapsedMilliseconds > 1500);
                    // Every tip is still empty after 1.5 s, so the boxes wait longer than that
                    // after an edit before they check.
                    Assert.All(boxes, box => Assert.Equal("", Tip(box)));

                    // Each text stops at a different stage: file found, ping answered, HTTP 200
                    // shown as "Success", HTTP 404 shown with its code, and for the reserved
                    // .invalid domain some final message that is not a waiting one.
                    Ui.Until(() => Tip(boxes[0]) == "File Found" && Tip(boxes[1]) == "Ping Success"
                                && Tip(boxes[2]) == "Success" && Tip(boxes[3]).Contains("404")
                                && Tip(boxes[4]) != "" && !Tip(boxes[4]).StartsWith("Waiting"));
                    Assert.All(boxes, box => Assert.NotNull(Ui.Field<PictureBox>(box, "StatusPictureBox").Image));
                }
            }
            File.Delete(file);
        }

        [Fact]
        public void PingAddressBox_StagesTurnedOffAreSkipped()
        {
            var file = Path.GetTempFileName();
            using (var server = new Server())
            {
                var boxes = Boxes(3);
                // Each box has a different stage switched off.
                boxes[0].DoPing = false;
                boxes[1].DoFileSystem = false;
                boxes[2].DoHttp = false;
                using (Ui.Show(boxes))
                {
                    boxes[0].Text = "127.0.0.1";
                    boxes[1].Text = file;
                    boxes[2].Text = server.Url + "ok/";
                    // Without ping, 127.0.0.1 goes to HTTP on port 80, where nothing listens.
                    Ui.Until(() => Tip(boxes[0]) != "" && !Tip(boxes[0]).StartsWith("Waiting"));
                    Assert.NotEqual("Ping Success", Tip(boxes[0]));
                    // Once the two tasks finish and another second passes, the file path with file
                    // checks off has no tip at all. The URL with HTTP off stays at "Waiting for
                    // Ping". Zero requests prove that no HTTP call reached the server.
                    Ui.Until(() => boxes.Skip(1).All(box => Ui.Field<Task>(box, "m_AsyncTask")?.IsCompleted == true));
                    var clock = Stopwatch.StartNew();
                    Ui.Until(() => clock.ElapsedMilliseconds > 1000);
                    Assert.Equal("", Tip(boxes[1]));
                    Assert.Equal("Waiting for Ping", Tip(boxes[2]));
                    Assert.Equal(0, server.Requests);
                }
            }
            File.Delete(file);
        }

        [Fact]
        public void PingAddressBox_ShowsNoResultOfTheTextBeforeAnEdit()
        {
            using (var server = new Server())
            {
                var box = Boxes(1)[0];
                using (Ui.Show(box))
                {
                    // The edit comes while the request for the first text waits for its answer.
                    box.Text = server.Url + "slow/";
                    // Waiting for m_AsyncTask makes sure the slow request has been sent before the
                    // edit.
                    Ui.Until(() => Ui.Field<Task>(box, "m_AsyncTask")?.IsCompleted == true);
                    box.Text = "127.0.0.1";
                    // The slow request's 404 is now being sent, and after one more second the tip
                    // must still show the ping result for the new text.
                    Ui.Until(() => server.Requests == 1);
                    var clock = Stopwatch.StartNew();
                    Ui.Until(() => clock.ElapsedMilliseconds > 1000);
                    Assert.Equal("Ping Success", Tip(box));
                }
            }
        }

        [Fact]
        public void HighlightTextBox_ColoursListedTextsAndRegexMatches()
        {
            var box = new HighlightTextBox { AutoHighlightColor = Color.Red, ForeColor = Color.Black, Width = 400 };
            box.HighlightTexts.Add("cat");
            // Both the listed text and the digit pattern use AutoHighlightColor.
            box.HighlightRegexs.Add(@"\d+");
            using (Ui.Show(box))
            {
                // Mono's RichTextBox reports the colour of the last character wrongly, so each text
                // ends in a '.' that is not read.
                string Colours()
                {
                    // Each mark is "x" for a red character and "." for any other; the last
                    // character gets no mark.
                    var marks = "";
                    for (var i = 0; i < box.TextLength - 1; i++)
                    {
                        box.Select(i, 1);
                        marks += box.SelectionColor.ToArgb() == Color.Red.ToArgb() ? "x" : ".";
                    }
                    return marks;
                }

                box.Text = "cat 42 dog cat.";
                // For "cat 42 dog cat.", the 14 marks are cat xxx, space, 42 xx, " dog " as five
                // dots, and cat xxx.
                Assert.Equal("xxx.xx.....xxx", Colours());
                box.Text = "dog 7 cats.";
                // Only the "cat" of "cats" is red, so listed texts match inside words.
                Assert.Equal("....x.xxx.", Colours());
                box.HighlightRegexs.Add("(");
                // The invalid pattern "(" is only reported when the text is next set, as an
                // ArgumentException.
                Assert.ThrowsAny<ArgumentException>(() => box.Text = "cat 1.");
                box.HighlightRegexs.Remove("(");
                box.Text = "1 cat.";
                // Once "(" is removed, highlighting works again: "1 cat." gives x.xxx.
                Assert.Equal("x.xxx", Colours());
            }
        }

        [Fact]
        public void TextFileBox_ShowsTheTailAndFollowsTheFileWhileLive()
        {
            var path = Path.GetTempFileName();
            File.WriteAllText(path, "old line\nlast line\n");
            // The 19-byte file ends in "last line\n", which is exactly the 10 bytes BytesToRead
            // allows.
            var box = new TextFileBox { FilePath = path, BytesToRead = 10, UpdateTimeInMilliSecond = 100, Height = 200 };
            using (Ui.Show(box))
            {
                box.UpdateText();
                Assert.Equal("last line\n", box.Text.Replace("\r\n", "\n"));
                File.AppendAllText(path, "new\n");
                box.LiveUpdate = true;
                // After "new\n" is appended the file has 23 bytes, whose last 10 are "
                // line\nnew\n". Live polling every 100 ms must pick this up.
                Ui.Until(() => box.Text.Replace("\r\n", "\n") == " line\nnew\n");
                box.LiveUpdate = false;
                box.FilePath = path + ".missing";
                box.UpdateText();
                // A missing file gives empty text and no exception.
                Assert.Equal("", box.Text);
            }
            File.Delete(path);
        }

        [Fact]
        public void ProgressBarWithCaption_PaintsThePercentageOverTheBar()
        {
            // 30 of 120 must paint exactly what a custom text of "25%" paints, and differ from no text;
            // an empty range paints "0%".
            var bars = Enumerable.Range(0, 5).Select(i => new ProgressBarWithCaption
            {
                Maximum = i < 3 ? 120 : 0, Value = i < 3 ? 30 : 0, Location = new Point(10, 10 + 40 * i), Size = new Size(200, 30),
                DisplayStyle = i % 3 == 0 ? ProgressBarWithCaption.ProgressBarDisplayText.Percentage
                                      : ProgressBarWithCaption.ProgressBarDisplayText.CustomText
            }).ToArray();
            // Bars 0 and 3 use Percentage (i % 3 == 0) and the others CustomText. Bar 2's empty
            // text paints the bar with no caption.
            bars[1].CustomText = "25%";
            bars[2].CustomText = "";
            bars[4].CustomText = "0%";
            using (Ui.Show(bars))
            {
                string Capture(Control bar)
                {
                    using (var image = new Bitmap(bar.Width, bar.Height))
                    {
                        using (var graphics = Graphics.FromImage(image))
                            graphics.CopyFromScreen(bar.PointToScreen(Point.Empty), Point.Empty, bar.Size);
                        var pixels = new List<int>();
                        for (var x = 0; x < image.Width; x++)
                            for (var y = 0; y < image.Height; y++) pixels.Add(image.GetPixel(x, y).ToArgb());
                        return string.Join(",", pixels);
                    }
                }

                // The check repeats until painting has finished, since the bars paint
                // asynchronously.
                Ui.Until(() => Capture(bars[0]) == Capture(bars[1]) && Capture(bars[0]) != Capture(bars[2])
                            && Capture(bars[3]) == Capture(bars[4]));
            }
        }

        [Fact]
        public void GarvaviaNumericUpDown_ShowsZeroPaddedDigits()
        {
            using (var box = new GarvaviaNumericUpDown { DigitsDisplayed = 3 })
            {
                box.Value = 7;
                // Three digits pad 7 to "007".
                Assert.Equal("007", box.Text);
            }
        }

        [Fact]
        public void TabControlMethods_AddTabOnceAndRemoveIt()
        {
            using (var tabs = new TabControl())
            {
                var page = new TabPage("Log");
                tabs.AddTab(page);
                tabs.AddTab(page);
                // A second add of the same page and an add of null are both ignored, leaving one
                // page.
                tabs.AddTab(null);
                Assert.Equal(new[] { page }, tabs.TabPages.Cast<TabPage>());
                tabs.RemoveTab(page);
                // Removing a page that is no longer present does not throw.
                tabs.RemoveTab(page);
                Assert.Empty(tabs.TabPages);
            }
        }
    }
}
