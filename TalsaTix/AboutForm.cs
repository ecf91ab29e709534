/*
 * Builds a fixed-size, centred dialog that shows the product title, the version of the assembly
 * defining the form's runtime type, and the registered user and company passed in. OK closes it
 * with DialogResult.OK.
 */
using System.Drawing;
using System.Windows.Forms;

namespace TalsaTix
{
    /// <summary>
    /// The product's name and version, and the user and company it is registered to.
    /// </summary>
    public class AboutForm : Form
    {
        public AboutForm(string userName, string companyName)
        {
            Text = "About Garvavia FLM Service Manager";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(380, 150);
            Controls.Add(new Label
            {
                Location = new Point(12, 12),
                Size = new Size(356, 90),
                Text = "Garvavia FLM Service Manager v12\nVersion " + GetType().Assembly.GetName().Version
                    + "\n\nRegistered user: " + userName + "\nCompany: " + companyName
            });
            // At its default 75-pixel width, the button spans x 293 to 368 and so lines up with
            // the label's right edge. AcceptButton lets Enter close the dialog as well.
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(293, 112) };
            Controls.Add(ok);
            AcceptButton = ok;
        }
    }
}
