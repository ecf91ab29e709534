/*
 * Shows the NumericUpDown value as a whole number padded with leading zeros. Setting
 * DigitsDisplayed rebuilds a format string of that many zeros, and UpdateEditText applies it
 * whenever the base control refreshes the text.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Garvavia.GUI
{
    public class GarvaviaNumericUpDown : NumericUpDown
    {
        private System.ComponentModel.IContainer components;

        [Category("Data"), System.ComponentModel.Description("Specifies the number of digits displayed")]
        public uint DigitsDisplayed
        {
            get
            {
                return m_DigitsDisplayed;
            }
            set
            {
                m_DigitsDisplayed = value;
                UpdateDigitFormatter();
            }
        }

        public uint m_DigitsDisplayed = 1;

        private string m_DigitFormatter = string.Empty;

        private void UpdateDigitFormatter()
        {
            // Three digits give "000", so 7 shows as "007". Longer numbers are not cut, so 1234
            // stays "1234".
            m_DigitFormatter = new string('0', (int)m_DigitsDisplayed);
        }

        protected override void ValidateEditText()
        {
            // The text is parsed back into Value only after a user edit.
            if (UserEdit)
            {
                base.ValidateEditText();
            }
        }

        protected override void UpdateEditText()
        {
            // Convert.ToInt32 rounds halves to even, so 2.5 shows as 2.
            Text = Convert.ToInt32(Value).ToString(m_DigitFormatter);
        }

        public GarvaviaNumericUpDown()
        {
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        }
    }
}
