/*
 * Draws a caption over a ProgressBar after the base control has painted it. On each WM_PAINT
 * message (15), WndProc lets the base draw the bar, then draws either the percentage or CustomText
 * centred in m_DrawRectangle. InitializeComponent hooks the Resize, Layout and MarginChanged
 * events, and each of them rebuilds that rectangle from the current size. Only the CustomText
 * setter forces a repaint; the font, colour and DisplayStyle setters just store values, which are
 * used at the next paint.
 */
using System;
using System.Drawing;
using System.Windows.Forms;


namespace Garvavia.GUI
{
    public class ProgressBarWithCaption : System.Windows.Forms.ProgressBar
    {
        public enum ProgressBarDisplayText
        {
            Percentage,
            CustomText
        }
        /// <summary>
        /// This stays all zero until one of the three event handlers first runs.
        /// </summary>
        private Rectangle m_DrawRectangle;

        private ProgressBarDisplayText m_DisplayStyle;

        private Font m_ProgressFont = new Font("Arial", 8.25F, FontStyle.Regular);
        private Font m_CustomTextFont = new Font("Arial", 8.25F, FontStyle.Regular);
        private string m_CustomText;

        private Color m_CustomTextForeColor = Color.Black;
        private Color m_ProgressForeColor = Color.Black;

        /// <summary>
        /// The text is one centred line; text too wide is cut at a word and ends with an ellipsis.
        /// </summary>
        TextFormatFlags m_TextFlags = TextFormatFlags.SingleLine | TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.WordEllipsis;

        public ProgressBarWithCaption()
        {
            InitializeComponent();
        }

        public Font ProgressFont
        {
            get
            {
                return m_ProgressFont;
            }
            set
            {
                m_ProgressFont = value;
            }
        }
        public Color CustomTextForeColor
        {
            get
            {
                return m_CustomTextForeColor;
            }
            set
            {
                m_CustomTextForeColor = value;
            }
        }

        public Color ProgressForeColor
        {
            get
            {
                return m_ProgressForeColor;
            }
            set
            {
                m_ProgressForeColor = value;
            }
        }

        public Font CustomTextFont
        {
            get
            {
                return m_CustomTextFont;
            }
            set
            {
                m_CustomTextFont = value;
            }
        }

        /// <summary>
        /// This defaults to Percentage, the first enum member, and a change shows at the next
        /// repaint.
        /// </summary>
        public ProgressBarDisplayText DisplayStyle
        {
            get {
                return m_DisplayStyle;
            }
            set {
                m_DisplayStyle = value;
            }
        }

        public string CustomText
        {
            get {
                return m_CustomText;
            }
            set
            {
                m_CustomText = value;
                // Invalidate queues a repaint so the new text appears without waiting for some
                // other paint.
                this.Invalidate();
            }
        }

        protected override void WndProc(ref System.Windows.Forms.Message m)
        {
            // The base paints the bar first, so the text drawn after it stays on top.
            base.WndProc(ref m);
            if (m.Msg == 15)
            {
                // A fresh Graphics is made for the window handle and disposed after each paint.
                using (System.Drawing.Graphics g = Graphics.FromHwnd(this.Handle))
                {
                    switch (DisplayStyle)
                    {
                        case ProgressBarDisplayText.CustomText:
                            // CustomText uses its own font and colour, separate from the ones the
                            // percentage uses.
                            TextRenderer.DrawText(g, CustomText, m_CustomTextFont, m_DrawRectangle, m_CustomTextForeColor, m_TextFlags);
                            break;
                        case ProgressBarDisplayText.Percentage:
                            // Value 30 with Maximum 120 gives 25%; 1 of 3 gives 33.33, which
                            // rounds to 33%. An empty range (Maximum equal to Minimum) shows 0%.
                            int Percent = Maximum == Minimum ? 0 : Convert.ToInt32(Convert.ToDouble(Value - Minimum) / Convert.ToDouble(Maximum - Minimum) * 100);
                            string PercentText = string.Format("{0}%", Percent);
                            TextRenderer.DrawText(g, PercentText, m_ProgressFont, m_DrawRectangle, m_ProgressForeColor, m_TextFlags);
                            break;
                    }
                }
            }
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // ProgressBarWithCaption
            // 
            this.MarginChanged += new System.EventHandler(this.ProgressBarWithCaption_MarginChanged);
            this.Layout += new System.Windows.Forms.LayoutEventHandler(this.ProgressBarWithCaption_Layout);
            this.Resize += new System.EventHandler(this.ProgressBarWithCaption_Resize);
            this.ResumeLayout(false);
        }

        private Rectangle BuildDrawRectangle()
        {
            // The rectangle covers the whole control from its top-left corner; Margin has no part
            // in it.
            return new Rectangle(0, 0, Width, Height);
        }

        private void ProgressBarWithCaption_Resize(object sender, System.EventArgs e)
        {
            m_DrawRectangle = BuildDrawRectangle();
        }

        private void ProgressBarWithCaption_MarginChanged(object sender, System.EventArgs e)
        {
            m_DrawRectangle = BuildDrawRectangle();
        }

        private void ProgressBarWithCaption_Layout(object sender, System.Windows.Forms.LayoutEventArgs e)
        {
            m_DrawRectangle = BuildDrawRectangle();
        }
    }
}
