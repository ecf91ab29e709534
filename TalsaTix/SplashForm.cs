/*
 * Shows a centred window with the product name, no control box and no taskbar entry, and closes it
 * 3000 ms after it loads.
 */
using System.Drawing;
using System.Windows.Forms;

namespace TalsaTix
{
    /// <summary>
    /// Shown while the main form initializes; closes itself after a few seconds.
    /// </summary>
    public class SplashForm : Form
    {
        public SplashForm()
        {
            FormBorderStyle = FormBorderStyle.FixedSingle;
            ControlBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(420, 120);
            Controls.Add(new Label { Text = "Garvavia FLM Service Manager v12", Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter, Font = new Font(FontFamily.GenericSansSerif, 14F) });
            // The timer starts on Load rather than here, so the three seconds count from when the
            // form first appears. Tick stops the timer before closing, so it cannot fire again.
            Timer closer = new Timer { Interval = 3000 };
            closer.Tick += (s, e) => { closer.Stop(); Close(); };
            Load += (s, e) => closer.Start();
        }
    }
}
