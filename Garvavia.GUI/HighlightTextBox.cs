using System;
using System.Collections.Specialized;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace Garvavia.GUI
{
    /// <summary>
    /// A rich text box that shows every occurrence of each text in HighlightTexts and every match of
    /// each pattern in HighlightRegexs in AutoHighlightColor, and the rest in ForeColor. The colours
    /// are laid again whenever the text changes.
    /// </summary>
    public class HighlightTextBox : RichTextBox
    {
        private StringCollection m_HighlightTexts = new StringCollection();
        private StringCollection m_HighlightRegexs = new StringCollection();
        private bool m_Highlighting;

        public Color AutoHighlightColor { get; set; } = Color.Blue;

        public StringCollection HighlightTexts
        {
            get => m_HighlightTexts;
            set { m_HighlightTexts = value; Highlight(); }
        }

        public StringCollection HighlightRegexs
        {
            get => m_HighlightRegexs;
            set { m_HighlightRegexs = value; Highlight(); }
        }

        protected override void OnTextChanged(EventArgs e)
        {
            Highlight();
            base.OnTextChanged(e);
        }

        private void Highlight()
        {
            // Colouring goes through the selection, which must not start another pass.
            if (m_Highlighting) return;
            m_Highlighting = true;
            try
            {
                int start = SelectionStart, length = SelectionLength;
                string text = Text;
                Colour(0, text.Length, ForeColor);
                foreach (string word in m_HighlightTexts)
                    if (!string.IsNullOrEmpty(word))
                        for (int i = text.IndexOf(word, StringComparison.Ordinal); i >= 0;
                             i = text.IndexOf(word, i + word.Length, StringComparison.Ordinal))
                            Colour(i, word.Length, AutoHighlightColor);
                foreach (string pattern in m_HighlightRegexs)
                    foreach (Match match in Regex.Matches(text, pattern))
                        Colour(match.Index, match.Length, AutoHighlightColor);
                Select(start, length);
            }
            finally
            {
                m_Highlighting = false;
            }
        }

        private void Colour(int start, int length, Color color)
        {
            Select(start, length);
            SelectionColor = color;
        }
    }
}
