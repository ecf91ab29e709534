using System.Windows.Forms;

namespace TalsaTix
{
    static class Program
    {
        static void Main()
        {
            StartupForm form = new StartupForm();
            // A failed licence check closes (and so disposes) the form inside its constructor.
            if (!form.IsDisposed)
                Application.Run(form);
        }
    }
}
