using System;
using System.Diagnostics;
using System.Drawing;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

// The tests share one display and pump their windows on the test thread, so they run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Garvavia.GUI.Tests
{
    static class Ui
    {
        /// <summary>Pumps this thread's window messages until done holds, failing after 30 s.</summary>
        public static void Until(Func<bool> done, int timeoutMs = 30000)
        {
            var clock = Stopwatch.StartNew();
            while (!done() && clock.ElapsedMilliseconds < timeoutMs)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            Assert.True(done());
        }

        public static Form Show(params Control[] controls)
        {
            var form = new Form { StartPosition = FormStartPosition.Manual, Location = new Point(0, 0), Size = new Size(700, 500) };
            form.Controls.AddRange(controls);
            form.Show();
            return form;
        }

        public static T Field<T>(object owner, string name) =>
            (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
    }
}
