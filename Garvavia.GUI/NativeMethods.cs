/*
 * Declares the user32 calls that enumerate desktop windows, read each window's bounds and title,
 * and draw a window into a device context.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Text;

namespace Garvavia.GUI
{
    /// <summary>
    /// user32.dll declarations used by ScreenCapture.
    /// </summary>
    internal static class NativeMethods
    {
        /// <summary>
        /// Returning false from the callback stops EnumDesktopWindows from visiting further
        /// windows.
        /// </summary>
        public delegate bool CallBackPtr(IntPtr hWnd, IntPtr lParam);

        /// <summary>Fills left, top, right and bottom into X, Y, Width and Height.</summary>
        [DllImport("user32.dll")]
        public static extern bool GetWindowRect(IntPtr hWnd, ref Rectangle rect);

        [DllImport("user32.dll")]
        public static extern bool PrintWindow(IntPtr hWnd, IntPtr hdcBlt, uint nFlags);

        [DllImport("user32.dll")]
        public static extern bool EnumDesktopWindows(IntPtr hDesktop, CallBackPtr lpEnumCallbackFunction, int lParam);

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern int GetWindowTextLength(IntPtr hWnd);

        /// <summary>
        /// nMaxCount counts the terminating null, so a buffer sized GetWindowTextLength plus one
        /// holds the whole title, e.g. 5 + 1 = 6 for "Notes".
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern int GetWindowText(IntPtr hWnd, StringBuilder lpString, int nMaxCount);
    }
}
