using System.Windows.Forms;

namespace Garvavia.GUI
{
    /// <summary>
    /// Runs code on a control's own thread, marshalling the call when it comes from another thread.
    /// </summary>
    public static class ControlMethods
    {
        public enum InvokeOptions
        {
            /// <summary>The action is dropped once the control is disposed or being disposed.</summary>
            IfNotDisposed,

            /// <summary>The action runs in every case; a control without a handle runs it on the calling thread.</summary>
            Always
        }

        public static void InvokeOnRequired(this Control control, MethodInvoker action,
                                            InvokeOptions options = InvokeOptions.IfNotDisposed)
        {
            if (options == InvokeOptions.IfNotDisposed && (control.IsDisposed || control.Disposing))
                return;

            if (control.InvokeRequired)
                control.Invoke(action);
            else
                action();
        }
    }
}
