/*
 * Adds or removes a TabPage only when that changes the control: a null page, adding a page already
 * present, or removing one that is absent does nothing.
 */
using System;
using System.Windows.Forms;

namespace Garvavia.GUI {
    /// <summary>
    /// Extension methods for TabControl class
    /// </summary>
    public static class TabControlMethods
    {
        
        public static void AddTab(this TabControl tabControl, TabPage page)
        {
            if (page == null)
                return;

            if (tabControl.TabPages.Contains(page))
                return;

            // The page goes last among the tabs.
            tabControl.TabPages.Add(page);
        }

        public static void RemoveTab(this TabControl tabControl, TabPage page)
        {
            if (page == null)
                return;

            if (!tabControl.TabPages.Contains(page))
                return;

            tabControl.TabPages.Remove(page);
        }
    }
}
