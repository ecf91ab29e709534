/*
 * Starts, stops and restarts a Windows service, shows its status, and displays license, checkout
 * and history data read from a license file and a SQLite database, while keeping the service's
 * registration and network settings in the registry. The constructor shows a splash screen on its
 * own thread, builds the controls, checks the ActiveX license control, and loads registry
 * registration and settings; StartupForm_Load then creates the command queue and two timers.
 * Buttons and menu items only queue Command values, and the queue handler set up in Load
 * dispatches them to StartCommand, StopCommand, UpgradeCommand or AboutCommand, which post icon
 * refreshes back to the form with BeginInvoke. The FullStop event links a finished stop to a
 * restart that is waiting on it. State shared across these paths is the two license flags, the
 * registration codes read from the registry, and the codes parsed from the license file, which
 * DisplayMatchStatus compares.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SQLite;
using System.Drawing.Drawing2D;
using System.IO;
using System.Net;
using System.Runtime.CompilerServices;
using System.Security.Principal;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;
using LicenseControlLib;
using Microsoft.Win32;
using DRABERELService_v12;
using Garvavia.GUI;
using Garvavia.Policies;
using Garvavia.Threading;
using System.Drawing;
using System.Collections;
using System.Net.NetworkInformation;

namespace TalsaTix
{
    public partial class StartupForm : Form
    {
        /// <summary>
        /// Work items for m_Queue; the handler in StartupForm_Load acts on START, STOP, UPGRADE and
        /// ABOUT, so a queued NONE does nothing.
        /// </summary>
        private enum Command
        {
            NONE,
            START,
            STOP,
            UPGRADE,
            ABOUT,
        }

        // The model of this program
        private ServiceControl m_ServiceControl = new ServiceControl();
        /// <summary>
        /// Set by ReadConfig and the three radio handlers; writeConfig stores its enum name, which
        /// ReadConfig later matches against "DOMAIN", "WORKGROUP" and "TCPIP", and it decides
        /// whether invalid IP or port input is reset to defaults.
        /// </summary>
        private TransmissionMode m_transmissionMode;

        /// <summary>
        /// File that RecordAction appends to, read once at construction, so later registry changes
        /// are not seen; if the value is absent the path is empty and the append fails inside
        /// RecordAction's catch.
        /// </summary>
        private string LogTarget = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\Garvavia\\Paths", "FLMLogPath", string.Empty);
        /// <summary>
        /// SQLite database path passed to every SQLiteMethods call in this form; like LogTarget it
        /// is read only once.
        /// </summary>
        private string DBTarget = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\Garvavia\\Paths", "FLMDataPath", string.Empty);
        /// <summary>
        /// Serial number and access code parsed from the license file; an empty value means no file
        /// data, which DisplayMatchStatus and ValidateCodeMatch report instead of comparing.
        /// </summary>
        string file_SerialNumber = "";
        string file_AccessCode = "";

        int PRODUCT_FLMSERVER = 10;         // Garvavia FLM
        /// <summary>
        /// QuietTest accepts a license only when the control's Family equals this value.
        /// </summary>
        int FAMILY_FLMSERVERMAIN = 2;       // Family Object number of licensing
        /// <summary>
        /// Sent with FLM_MINOR_VERSION as the version for both the CHECK and UPGRADE license
        /// operations.
        /// </summary>
        int FLM_MAJOR_VERSION = 12;         // For "Up-version current installed version to higher version 12.x.x".

        string FLM_SERVICE_NAME = "Garvavia FLM Service v12";
        /// <summary>
        /// AutoReset event that StopCommand sets on every path, whether the service was already
        /// stopped or a stop was attempted. Restart and ConfigApplyButton_Click wait on it for up
        /// to 30000 ms before queuing START; one Set releases one waiter and then resets.
        /// </summary>
        EventWaitHandle FullStop = new EventWaitHandle(false, EventResetMode.AutoReset);
        /// <summary>
        /// Created and started in StartupForm_Load and stopped in StartupForm_FormClosing; every
        /// handler that queues a Command relies on Load having run first.
        /// </summary>
        ProcessQueue<Command> m_Queue;
        /// <summary>
        /// Windows Forms timers, so their ticks run on the form's thread: updateTimer every 5 s
        /// refreshes status and licenses, slowTimer every 10 s refreshes the visible grid and the
        /// trace flag.
        /// </summary>
        private System.Windows.Forms.Timer updateTimer;
        private System.Windows.Forms.Timer slowTimer;

        /// <summary>
        /// Cached by the ResourceManager property on first use; resourceCulture stays null unless
        /// Culture is set.
        /// </summary>
        private static System.Resources.ResourceManager resourceMan;
        private static System.Globalization.CultureInfo resourceCulture;

        /// <summary>
        /// Order matters here: the splash comes first, then the controls, then the license control
        /// check, then registry reads that fill controls, so nothing touches a control before
        /// InitializeComponent has created it.
        /// </summary>
        public StartupForm()
        {
            // Instantaite a small form handling the wait while this initialize itself with database
            m_splash = new SplashForm();

            // Bring the splash screen to user sight
            m_splash.Focus();

            // Thread must be a separate thread because initialize component requires ownership of the main thread
            Thread t = new Thread(() =>
            {
                // ShowDialog runs the splash's own message loop on this thread, leaving the
                // constructor thread free to build the form.
                m_splash.ShowDialog();
            });

            // A background thread does not keep the process alive if the splash is still open when
            // the main form exits.
            t.IsBackground = true;
            t.Start();

            // Creates every control and wires the designer events, including the radio
            // CheckedChanged handlers that ReadConfig triggers below.
            InitializeComponent();

            // Live reloading of the trace log is off until the Trace Log tab is selected;
            // MainTabControl_SelectedIndexChanged switches it on there and off for the grid tabs.
            LogBox.UpdateTimeInMilliSecond = 10000;
            LogBox.LiveUpdate = false;

            // Both checks must return true; if either fails the user sees an error and Close is
            // requested.
            bool axAPILoaded = new InternalVerificationTool().CheckGarvaviaInternalSignatureOCX("{D884BBEF-1A43-486C-B23B-FE7E9E2CB86B}");
            bool axCALLoaded = new InternalVerificationTool().CheckLIcenseControl(axLicenseAPI, 1); //Added for security. 
            if (!axAPILoaded || !axCALLoaded)
            {
                MessageBox.Show("Error 11985 - This application is corrupted. Contact support@vendor-site.example for assistance.");
                Close();
            }

            // ReadLicenses hands RecordReadFailure to ReadFail.Apply on each failed parse, so how
            // often that failure is logged depends on DoOnlyCount's handling of the count 3.
            ReadFail = new DoOnlyCount(3);

            // Registry registration must be loaded before UpdateDaysLabel, and ReadConfig needs
            // the designer checklists and radio buttons to exist.
            CheckRegistryForLicense();
            ReadConfig();

            // Check to see if we have the days left.
            UpdateDaysLabel();

            // Look for tracelog flag in the registry.
            setTrace();

            try
            {
                // If the current account's SID has no account domain, AccountDomainSid is null and
                // ToString throws, which lands in the catch and stores an empty Domain ID.
                string domainSid = WindowsIdentity.GetCurrent().User.AccountDomainSid.ToString();
                Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Domain ID", domainSid);
            }
            catch (Exception)
            {
                RecordAction("Domain ID Not found.");
                Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Domain ID", "");
            }

            // Runs once per start against the database at DBTarget, before any timer reads the
            // records table.
            SQLiteMethods.CleanRecordsTable(DBTarget);

            GC.WaitForPendingFinalizers();
            GC.Collect();
        }

        /// <summary>
        /// Builds the status-bar text from a fresh license check and the current Windows user name,
        /// and refreshes both license flags as a side effect.
        /// </summary>
        void UpdateDaysLabel()
        {
            PSLICENSE_ERRORCODE LicenseManagerPass; //Variable to hold error passed back from findLicense()
            LicenseManagerPass = PSLICENSE_ERRORCODE.PSLicense_OK; //To pass in as a class reference. 
            // QuietTest writes the CHECK error code into LicenseManagerPass; only its boolean
            // result is used here.
            LicenseIsVerified = QuietTest(ref LicenseManagerPass);

            LicenseDataFound = LicenseIsVerified;

            // CheckRegistryForLicense then sets LicenseDataFound from the five registry values, so
            // after this call that flag reflects the registry rather than the check above.
            CheckRegistryForLicense();

            string labelText = "";
            if (!LicenseIsVerified)
            {
                labelText += "Garvavia FLM Service must be licensed in order to run. To purchase or renew a license, contact Garvavia Software Incorporated at www.vendor-site.example. ";
            }
            else
            {
                try
                {
                    // With DaysLeft of 30 the text becomes "The current license will expire in: 30
                    // days. Current User: ..."; a value of 0 or less adds no expiry text, and an
                    // exception from the ActiveX property adds the fallback sentence instead.
                    if (axLicenseAPI.DaysLeft > 0)
                    {
                        labelText += "The current license will expire in: " + axLicenseAPI.DaysLeft + " days. ";
                    }
                }
                catch (Exception)
                {
                    labelText += "See license document for expiration date.";
                }
            }
            // The user name is appended in every branch, including the unlicensed one.
            labelText += "Current User: " + System.Environment.UserName;

            DaysLabel.Text = labelText;

            GC.WaitForPendingFinalizers();
            GC.Collect();
        }

        void updateTimer_Tick(object sender, EventArgs e)
        {
            // Runs every 5 s whatever tab is shown, so the action icons and the Floating Licenses
            // grid stay current.
            StatusUpdate();
            DisplayLicenses();
        }

        void slowTimer_Tick(object sender, EventArgs e)
        {
            // Only the grid on the selected tab is reloaded; the license grid is handled by the
            // faster timer instead.
            if (MainTabControl.SelectedTab == CheckedOutTab)
            {
                UpdateCheckedOut();
            }
            else if (MainTabControl.SelectedTab == HistoryTab)
            {
                UpdateHistory();
            }

            // Re-reading the registry flag picks up a change made elsewhere within about 10 s and
            // keeps the menu check mark in step.
            setTrace();
        }

        /// <summary>
        /// Maps a service state to label text; the default branch covers any value outside the
        /// listed enum members.
        /// </summary>
        string StatusParse(ServiceControllerStatus Status)
        {
            switch (Status)
            {
                case ServiceControllerStatus.Stopped:
                    return "Stopped";

                case ServiceControllerStatus.StartPending:
                    return "Starting...";

                case ServiceControllerStatus.StopPending:
                    return "Stopping...";

                case ServiceControllerStatus.Running:
                    return "Running";

                case ServiceControllerStatus.ContinuePending:
                    return "Unpausing...";

                case ServiceControllerStatus.PausePending:
                    return "Pausing...";

                case ServiceControllerStatus.Paused:
                    return "Paused";

                default:
                    return "Status Unknown";
            }
        }

        /// <summary>
        /// Chooses the bitmap for each of the three action items and the status icon, in this
        /// priority: service missing, no license at all, Running, Stopped, then any other state.
        /// bitmapSet indices 0 to 2 are the coloured start, stop and restart images and 3 to 5
        /// their grey forms; each index is assigned only when it differs, so the 5-second refresh
        /// does not reassign unchanged items.
        /// </summary>
        private void StatusUpdate()
        {
            CheckRegistryForLicense();

            ServiceControllerStatus myControllerStatus = m_ServiceControl.ServiceStatus;

            StatusLabel.Text = StatusParse(myControllerStatus);

            // Check if the service exists. If it doesn't, present it.
            if (!m_ServiceControl.serviceExists())
            {
                if (StartStopList.Items[0].ImageIndex != 3)
                {
                    StartStopList.Items[0].ImageIndex = 3;
                }

                if (StartStopList.Items[1].ImageIndex != 4)
                {
                    StartStopList.Items[1].ImageIndex = 4;
                }

                if (StartStopList.Items[2].ImageIndex != 5)
                {
                    StartStopList.Items[2].ImageIndex = 5;
                }

                // ServiceControllerStatus.Stopped has the value 1, so this picks iconSet image 1,
                // the stopped-state icon.
                StatusBox.Image = iconSet.Images[(int)ServiceControllerStatus.Stopped];
                return;
            }

            // If there is no valid license, the buttons should say that.
            if (!LicenseIsVerified && !LicenseDataFound)
            {
                if (StartStopList.Items[0].ImageIndex != 3)
                {
                    StartStopList.Items[0].ImageIndex = 3;
                }

                if (StartStopList.Items[1].ImageIndex != 4)
                {
                    StartStopList.Items[1].ImageIndex = 4;
                }

                if (StartStopList.Items[2].ImageIndex != 5)
                {
                    StartStopList.Items[2].ImageIndex = 5;
                }

                StatusBox.Image = iconSet.Images[(int)ServiceControllerStatus.Stopped];
                return;
            }

            // A running service can be stopped or restarted but not started, and shows the running
            // icon at index 0.
            if (myControllerStatus == ServiceControllerStatus.Running)
            {
                if (StartStopList.Items[0].ImageIndex != 3)
                {
                    StartStopList.Items[0].ImageIndex = 3;
                }

                if (StartStopList.Items[1].ImageIndex != 1)
                {
                    StartStopList.Items[1].ImageIndex = 1;
                }

                if (StartStopList.Items[2].ImageIndex != 2)
                {
                    StartStopList.Items[2].ImageIndex = 2;
                }

                StatusBox.Image = iconSet.Images[0];
                return;
            }
            // A stopped service can only be started.
            if (myControllerStatus == ServiceControllerStatus.Stopped)
            {
                if (StartStopList.Items[0].ImageIndex != 0)
                {
                    StartStopList.Items[0].ImageIndex = 0;
                }

                if (StartStopList.Items[1].ImageIndex != 4)
                {
                    StartStopList.Items[1].ImageIndex = 4;
                }

                if (StartStopList.Items[2].ImageIndex != 5)
                {
                    StartStopList.Items[2].ImageIndex = 5;
                }

                StatusBox.Image = iconSet.Images[(int)ServiceControllerStatus.Stopped];
                return;
            }


            // Pending and paused states grey all three actions and show the waiting icon at index
            // 2.
            if (StartStopList.Items[0].ImageIndex != 3)
            {
                StartStopList.Items[0].ImageIndex = 3;
            }

            if (StartStopList.Items[1].ImageIndex != 4)
            {
                StartStopList.Items[1].ImageIndex = 4;
            }

            if (StartStopList.Items[2].ImageIndex != 5)
            {
                StartStopList.Items[2].ImageIndex = 5;
            }

            StatusBox.Image = iconSet.Images[2];
        }

        /// <summary>
        /// Tracing is on only when the stored value is exactly "1"; any other string, a missing
        /// value or a missing key (where GetValue returns null) turns it off.
        /// </summary>
        void setTrace()
        {
            string value = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\Garvavia\\Paths", "FLMLogActive", "0");

            bool status = false;
            if (value == "1")
            {
                status = true;
            }

            traceLogToolStripMenuItem.Checked = status;
            // b_trace gates RecordAction and makes StartCommand use the trace start path.
            b_trace = status;
        }

        /// <summary>
        /// Rebuilds the checkout grid from the database and restores the previous scroll position;
        /// each row needs at least three strings, for product, PC and user.
        /// </summary>
        void UpdateCheckedOut()
        {
            // Captured before Clear, because clearing the list resets TopItem.
            checkoutScroll = getScroll(targetGrid.CHECK);

            CheckedOutView.Items.Clear();
            foreach (string[] entry in SQLiteMethods.ReadCheckoutTable(DBTarget))
            {
                ListViewItem row = new ListViewItem();

                row.Name = entry[0];
                row.Text = entry[0];
                row.SubItems.Add(entry[1]);
                row.SubItems.Add(entry[2]);

                CheckedOutView.Items.Add(row);
            }

            try
            {
                // If the table shrank, say from 20 rows to 5 with the saved top at 12, the index
                // is out of range and the catch leaves the grid at its top.
                CheckedOutView.Items[checkoutScroll].Selected = true;
                CheckedOutView.TopItem = CheckedOutView.SelectedItems[0];
            }
            catch
            {
                //Do Nothing!
            }
        }

        /// <summary>
        /// Same rebuild-and-restore pattern as UpdateCheckedOut, with five columns per row and
        /// histMode limiting the time span.
        /// </summary>
        void UpdateHistory()
        {
            historyScroll = getScroll(targetGrid.HIST);

            HistoryView.Items.Clear();

            List<string[]> hEvents = SQLiteMethods.ReadRecordsTable(DBTarget, histMode);

            // Walks the list backwards, so the last record returned by ReadRecordsTable is shown
            // first.
            for (int i = hEvents.Count - 1; i >= 0; i--)
            {
                string[] entry = hEvents[i];
                ListViewItem row = new ListViewItem();

                row.Name = entry[0];
                row.Text = entry[0];
                row.SubItems.Add(entry[1]);
                row.SubItems.Add(entry[2]);
                row.SubItems.Add(entry[3]);
                row.SubItems.Add(entry[4]);

                HistoryView.Items.Add(row);
            }

            try
            {
                HistoryView.Items[historyScroll].Selected = true;
                HistoryView.TopItem = HistoryView.SelectedItems[0];
            }
            catch
            {
                //Do Nothing!
            }
        }

        #region zContextMenu Handlers

        /// <summary>
        /// Queues ABOUT exactly as the Help menu item does.
        /// </summary>
        private void aboutItem_Click(object sender, EventArgs e)
        {
            m_Queue.QueueItemToProcess(Command.ABOUT);
        }

        #endregion

        /// <summary>
        /// One click activates an item because Activation is OneClick; the item's Tag, set in the
        /// designer, selects the action.
        /// </summary>
        private void StartStopList_Click(object sender, EventArgs e)
        {
            if (!m_ServiceControl.serviceExists())
            {
                MessageBox.Show("ERROR: Garvavia FLM Service is not installed!", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            string item = (string)StartStopList.SelectedItems[0].Tag;

            if (item == "StartService")
            {
                // The Security tab settings are written before each START so the service starts
                // with the values now on screen.
                writeConfig();
                m_Queue.QueueItemToProcess(Command.START);
            }
            else if (item == "StopService")
            {
                m_Queue.QueueItemToProcess(Command.STOP);
            }
            else if (item == "RestartService")
            {
                // STOP is queued, then this thread blocks for up to 30 s until StopCommand sets
                // FullStop, and only then are settings written and START queued.
                m_Queue.QueueItemToProcess(Command.STOP);
                FullStop.WaitOne(30000);
                writeConfig();
                m_Queue.QueueItemToProcess(Command.START);
            }
        }

        /// <summary>
        /// Owner-draw handler for the action list: draws the bitmap chosen by StatusUpdate at its
        /// natural size, then the text to its right.
        /// </summary>
        private void StartStopList_DrawItem(object sender, DrawListViewItemEventArgs e)
        {
            Image img = bitmapSet.Images[e.Item.ImageIndex];
            // Half pixel offset with nearest-neighbour sampling keeps the bitmap's pixels
            // unsmoothed.
            e.Graphics.PixelOffsetMode = PixelOffsetMode.Half;
            e.Graphics.InterpolationMode = InterpolationMode.NearestNeighbor;
            e.Graphics.DrawImage(img, e.Item.Bounds.Left, e.Item.Bounds.Top, img.Width, img.Height);
            // Text starts 2 px past the image and sits near mid-height: an item with Top 0 and
            // height 70 gives y = 0 + 2 + 35 - 10 = 27.
            using (SolidBrush brush = new SolidBrush(e.Item.ForeColor))
                e.Graphics.DrawString(e.Item.Text, e.Item.Font, brush, e.Bounds.X + 2 + img.Width, e.Item.Bounds.Top + 2 + (e.Item.Bounds.Bottom - e.Item.Bounds.Top) / 2 - 10);
            // The image list hands out a new copy of the image on each read.
            img.Dispose();
        }

        /// <summary>
        /// Parses the license file through CPXML and returns its license entries, or an empty list
        /// on failure. Both paths refresh the file codes and the Codes tab labels and then call
        /// DisplayMatchStatus.
        /// </summary>
        private ArrayList ReadLicenses()
        {
            ArrayList licenses = new ArrayList();
            long expDate = 0;
            string serial_number = "";
            string access_code = "";
            long FORMAT_VERSION = 0;
            string CustomerName = "";

            if (new CPXML().ParseLicenseFile(licenses, ref expDate, ref serial_number, ref access_code, ref FORMAT_VERSION, ref CustomerName))    // Also to display here.
            {
                // flmOwnLicense is kept in a field and is not added to the returned list.
                flmOwnLicense = new CLicense();

                flmOwnLicense.ProductName = "29900000 FLM Server | v12";
                flmOwnLicense.SerialNumber = serial_number;
                flmOwnLicense.AccessCode = access_code;
                flmOwnLicense.LicensedSeats = 1;

                FoundLabel.Text = "License File Found!";
                file_SerialNumber = flmOwnLicense.SerialNumber;
                file_AccessCode = flmOwnLicense.AccessCode;
                SerLabel.Text = "Serial Number: " + file_SerialNumber;
                AccLabel.Text = "Access Code: " + file_AccessCode;
                DisplayMatchStatus();
                return licenses;
            }
            else
            {
                // Failure falls through to the code below, which clears the file codes so
                // DisplayMatchStatus reports that there is no file data.
                ReadFail.Apply(RecordReadFailure);
            }

            FoundLabel.Text = "License File Not Found!";
            file_SerialNumber = "";
            file_AccessCode = "";
            SerLabel.Text = "Serial Number: " + file_SerialNumber;
            AccLabel.Text = "Access Code: " + file_AccessCode;
            DisplayMatchStatus();
            return new ArrayList();
        }

        private void RecordReadFailure()
        {
            RecordAction("ERROR: Failed to read license file");
        }

        /// <summary>
        /// Column order here must match the designer columns: product, licensed seats, active
        /// seats, serial number, access code.
        /// </summary>
        private void AddLicenseToList(CLicense license)
        {
            ListViewItem row = new ListViewItem();

            row.Name = license.ProductName;
            row.Text = license.ProductName;
            row.SubItems.Add(license.LicensedSeats.ToString());
            row.SubItems.Add(GetActiveSeatCount(license).ToString());
            row.SubItems.Add(license.SerialNumber);
            row.SubItems.Add(license.AccessCode);

            LicenseList.Items.Add(row);
        }

        /// <summary>
        /// Active seats are the checkout rows whose product name matches, so product names must
        /// agree between the license file and the checkout table.
        /// </summary>
        int GetActiveSeatCount(CLicense license)
        {
            return SQLiteMethods.GetCheckoutsCount(DBTarget, license.ProductName);
        }

        /// <summary>
        /// Called every 5 s and on selecting the Floating Licenses tab; it also refreshes the Codes
        /// tab, because ReadLicenses updates those labels.
        /// </summary>
        void DisplayLicenses()
        {
            try
            {
                // getScroll already returns 0 on failure; this catch only adds a second fallback.
                floatingScroll = getScroll(targetGrid.FLOAT);
            }
            catch (Exception)
            {
                floatingScroll = 0;
            }
            LicenseList.Items.Clear();

            ArrayList licenses = ReadLicenses();

            // Update items in form controls zOrdering
            foreach (CLicense license in licenses)
            {
                AddLicenseToList(license);
            }

            LicenseList.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent);
            LicenseList.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize);

            // Restoring the saved top row fails quietly when the list is now shorter or empty.
            try
            {
                LicenseList.Items[floatingScroll].Selected = true;
                LicenseList.TopItem = LicenseList.SelectedItems[0];
            }
            catch
            {
                //Do Nothing!
            }
        }

        /// <summary>
        /// Loads the newly selected grid at once instead of waiting for a timer tick; live log
        /// reloading is turned on only for the Trace Log tab.
        /// </summary>
        private void MainTabControl_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (MainTabControl.SelectedTab == LicenseTab)
            {
                LogBox.LiveUpdate = false;
                DisplayLicenses();
                return;
            }

            if (MainTabControl.SelectedTab == CheckedOutTab)
            {
                LogBox.LiveUpdate = false;
                UpdateCheckedOut();
                return;
            }

            if (MainTabControl.SelectedTab == HistoryTab)
            {
                LogBox.LiveUpdate = false;
                UpdateHistory();
                return;
            }

            if (MainTabControl.SelectedTab == TraceLogTab)
            {
                try
                {
                    // Loads the log text right away, before LiveUpdate starts its periodic
                    // reloads; a read failure is only logged.
                    LogBox.UpdateText();
                }
                catch (Exception)
                {
                    RecordAction("Error displaying trace log.");
                }

                LogBox.LiveUpdate = true;

            }
        }

        /// <summary>
        /// Shared by StatusUpdate, which greys all actions only when both are false;
        /// UpdateDaysLabel, UpgradeCommand and CheckRegistryForLicense all write them.
        /// </summary>
        bool LicenseDataFound;
        bool LicenseIsVerified;
        /// <summary>
        /// Registration values read from the registry; the serial number and access code are
        /// compared with the license file, and the name and company are passed to AboutForm.
        /// </summary>
        string m_UserName;
        string m_CompanyName;
        string m_SerialNumber;
        string m_AccessCode;
        string m_LicenseType;

        /// <summary>
        /// Each value is the default (unnamed) value of its own subkey, which is why string.Empty
        /// is passed as the value name. GetValue returns null for a missing key, and IsNullOrEmpty
        /// treats null and empty alike, so all five subkeys must hold text for LicenseDataFound to
        /// be true.
        /// </summary>
        private void CheckRegistryForLicense()
        {
            m_AccessCode = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Access Code", string.Empty, string.Empty);
            m_CompanyName = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Company", string.Empty, string.Empty);
            m_LicenseType = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\License Type", string.Empty, string.Empty);
            m_UserName = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Name", string.Empty, string.Empty);
            m_SerialNumber = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Serial Number", string.Empty, string.Empty);

            if (string.IsNullOrEmpty(m_AccessCode)
                || string.IsNullOrEmpty(m_CompanyName)
                || string.IsNullOrEmpty(m_LicenseType)
                || string.IsNullOrEmpty(m_UserName)
                || string.IsNullOrEmpty(m_SerialNumber))
            {
                LicenseDataFound = false;
            }
            else
            {
                LicenseDataFound = true;
            }

            // Keeps the Codes tab match label in step with the registry; through StatusUpdate this
            // runs every 5 s.
            DisplayMatchStatus();
        }

        private void StartupForm_FormClosing(object sender, EventArgs e)
        {
            if (m_splash != null)
            {
                // The splash belongs to its own thread, so its Close is routed through
                // InvokeOnRequired.
                ControlMethods.InvokeOnRequired(m_splash, new MethodInvoker(() =>
                {
                    m_splash.Close();
                }));
            }

            // The queue and timers are stopped so no command or refresh runs while the form is
            // closing.
            m_Queue.Stop();

            updateTimer.Stop();
            slowTimer.Stop();
            try
            {
                string regBase = "HKEY_CURRENT_USER\\SOFTWARE\\Garvavia\\FLM\\12.0\\Settings";
                // Integers are written as DWORD values, which StartupForm_Load unboxes with an int
                // cast; MainState is a double and is stored as a string.
                Registry.SetValue(regBase, "MainHeight", this.Height);
                Registry.SetValue(regBase, "MainWidth", this.Width);
                Registry.SetValue(regBase, "MainLeft", this.DesktopBounds.Left);
                Registry.SetValue(regBase, "MainTop", this.DesktopBounds.Top);
                Registry.SetValue(regBase, "MainState", 0.0);
            }
            catch
            {
                //Do nothing.
            }
        }

        /// <summary>
        /// Created in the constructor before any license read takes place.
        /// </summary>
        DoOnlyCount ReadFail;

        /// <summary>
        /// Runs after the constructor: it fills the grids and icons once, starts the command queue
        /// and timers, and then restores the saved window position.
        /// </summary>
        private void StartupForm_Load(object sender, EventArgs e)
        {
            DisplayLicenses();

            // Forces the three owner-drawn action items to repaint before StatusUpdate sets their
            // images.
            StartStopList.RedrawItems(0, 2, false);

            StatusUpdate();

            CheckRegistryForLicense();

            m_Queue = new ProcessQueue<Command>("Command Processing Queue", true);

            // Each command is checked on its own, so exactly one branch runs for each listed value
            // and NONE runs none.
            m_Queue.ProcessItem += (t, command) =>
            {
                if (command.Item == Command.START)
                {
                    StartCommand();
                }
                if (command.Item == Command.STOP)
                {
                    StopCommand();
                }
                if (command.Item == Command.UPGRADE)
                {
                    UpgradeCommand();
                }
                if (command.Item == Command.ABOUT)
                {
                    AboutCommand();
                }
            };

            m_Queue.Start();

            updateTimer = new System.Windows.Forms.Timer();
            updateTimer.Interval = 5000;
            updateTimer.Tick += updateTimer_Tick;
            updateTimer.Start();

            slowTimer = new System.Windows.Forms.Timer();
            slowTimer.Interval = 10000;
            slowTimer.Tick += slowTimer_Tick;
            slowTimer.Start();

            StatusUpdate();
            try
            {
                string regBase = "HKEY_CURRENT_USER\\SOFTWARE\\Garvavia\\FLM\\12.0\\Settings";
                // Saved bounds are clamped: a height of 150 becomes 200, a width of 6000 becomes
                // 500, a left of -20 becomes 10. A missing value falls back to the current size; a
                // value of another type makes the cast throw, and the designer bounds are kept.
                int height = (int)Registry.GetValue(regBase, "MainHeight", this.Height);
                if (height < 200 || height > 4000)
                {
                    height = 200;
                }

                int width = (int)Registry.GetValue(regBase, "MainWidth", this.Width);
                if (width < 500 || width > 5000)
                {
                    width = 500;
                }

                int left = (int)Registry.GetValue(regBase, "MainLeft", this.Left);
                if (left < 0 || left > 5000)
                {
                    left = 10;
                }

                int top = (int)Registry.GetValue(regBase, "MainTop", this.Top);
                if (top < 0 || top > 5000)
                {
                    top = 10;
                }

                DesktopBounds = new Rectangle(left, top, width, height);
            }
            catch
            {
                //Do nothing.
            }
        }

        /// <summary>
        /// Appends one line, "&lt;local time&gt; - &lt;action&gt;", only while tracing is on; a
        /// write failure is ignored.
        /// </summary>
        private void RecordAction(string action)
        {
            if (b_trace)
            {
                try
                {
                    // Standard action
                    File.AppendAllText(LogTarget, DateTime.Now.ToString() + " - " + action + "\n");

                }
                catch
                {
                    // Just continue. It should be OK
                }
            }
        }

        private void refreshDaysRemainingToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // Reruns the license check and rebuilds the status-bar text on demand.
            UpdateDaysLabel();
        }

        private void aboutGarvaviaFLMToolStripMenuItem_Click(object sender, EventArgs e)
        {
            m_Queue.QueueItemToProcess(Command.ABOUT);
        }

        /// <summary>
        /// Checks for the installed service before queuing UPGRADE, as RegButton_Click does.
        /// </summary>
        private void upgradeToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (!m_ServiceControl.serviceExists())
            {
                MessageBox.Show("ERROR: Garvavia FLM Service is not installed!", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            m_Queue.QueueItemToProcess(Command.UPGRADE);
        }

        /// <summary>
        /// Runs the control's CHECK for the product and version and logs the result text; the
        /// license counts only for OK or LIMITED_TRIAL with a matching product and Family. The ref
        /// argument receives the CHECK code, and any exception makes the result false.
        /// </summary>
        public bool QuietTest(ref PSLICENSE_ERRORCODE SIMError)
        {
            try
            {
                int v_major = FLM_MAJOR_VERSION;
                int v_minor = FLM_MINOR_VERSION;
                SIMError = axLicenseAPI.Op(LICENSESIMOPERATION.CHECK, GARVAVIA_PRODUCT.FLM_SERVER, v_major, v_minor);

                string Result = axLicenseAPI.GetErrorString(SIMError, LICENSESIMOPERATION.CHECK, GARVAVIA_PRODUCT.FLM_SERVER);
                RecordAction(Result);

                bool OKFLM;
                if (SIMError == PSLICENSE_ERRORCODE.PSLicense_OK || SIMError == PSLICENSE_ERRORCODE.PSLicense_LIMITED_TRIAL)
                {
                    if (axLicenseAPI.product == GARVAVIA_PRODUCT.FLM_SERVER)
                    {
                        if (axLicenseAPI.Family == FAMILY_FLMSERVERMAIN)
                        {
                            OKFLM = true;
                        }
                        else OKFLM = false;
                    }
                    else OKFLM = false;

                }
                else OKFLM = false;

                // product and Family are read before this UNLOAD call, which ends the check.
                axLicenseAPI.Op(LICENSESIMOPERATION.UNLOAD, GARVAVIA_PRODUCT.FLM_SERVER, v_major, v_minor);

                return OKFLM;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Runs the control's UPGRADE operation; it returns true only for OK. DECLINED returns
        /// false with no message, other codes are logged and shown, and an exception shows a
        /// generic error.
        /// </summary>
        public bool VerifyUpgrade()
        {
            try
            {
                PSLICENSE_ERRORCODE SIMError;

                SIMError = PSLICENSE_ERRORCODE.PSLicense_OK;

                SIMError = axLicenseAPI.Op(LICENSESIMOPERATION.UPGRADE, GARVAVIA_PRODUCT.FLM_SERVER, FLM_MAJOR_VERSION, FLM_MINOR_VERSION); //Call API upgrade routine

                if (SIMError == PSLICENSE_ERRORCODE.PSLicense_OK)
                {
                    MessageBox.Show("Successful Registration!");
                    return true;
                }

                else if (SIMError == PSLICENSE_ERRORCODE.PSLicense_DECLINED)
                {
                    return false; //Operation is cancelled by user
                }
                else
                {
                    string Result = axLicenseAPI.GetErrorString(SIMError, LICENSESIMOPERATION.UPGRADE, GARVAVIA_PRODUCT.FLM_SERVER);
                    RecordAction(Result);
                    MessageBox.Show(Result);
                }
            }
            catch (Exception)
            {
                MessageBox.Show("Error: License API Failure.");
            }

            return false;
        }

        /// <summary>
        /// In trace mode the trace start path is used instead. Otherwise it acts only when the
        /// service is Stopped and returns quietly in any other state.
        /// </summary>
        private void StartCommand()
        {
            if (b_trace)
            {
                StartTraceCommand();
                return;
            }

            if (m_ServiceControl.ServiceStatus != ServiceControllerStatus.Stopped)
            {
                return;
            }

            if (!m_ServiceControl.StartService())
            {
                string message = "Error: Could not start Garvavia FLM Service.";
                // The failure message is chosen by re-reading the status after the failed start.
                if (m_ServiceControl.ServiceStatus != ServiceControllerStatus.Stopped)
                {
                    message = "Error: Could not start Garvavia FLM Service because it is already running.";
                }

                BeginInvoke(new MethodInvoker(() => MessageBox.Show(message)));
                RecordAction("ERROR: The service failed to start.");
            }

            // After a short pause the icon refresh is posted to the form's thread with
            // BeginInvoke.
            Thread.Sleep(100);
            BeginInvoke(new MethodInvoker(StatusUpdate));
        }

        /// <summary>
        /// Same guard and refresh as StartCommand, but starts the service through
        /// StartTraceService.
        /// </summary>
        private void StartTraceCommand()
        {
            if (m_ServiceControl.ServiceStatus != ServiceControllerStatus.Stopped)
            {
                return;
            }

            if (!m_ServiceControl.StartTraceService())
            {
                BeginInvoke(new MethodInvoker(() => MessageBox.Show("Error: Garvavia FLM Service failed to start.")));
                RecordAction("ERROR: The service failed to start.");
            }
            else
            {
                RecordAction("Started Service in Trace Mode.");
            }

            Thread.Sleep(100);
            BeginInvoke(new MethodInvoker(StatusUpdate));
        }

        /// <summary>
        /// FullStop is set on both paths, so a restart or settings apply waiting on it continues
        /// even when there was nothing to stop.
        /// </summary>
        private void StopCommand()
        {
            if (m_ServiceControl.ServiceStatus != ServiceControllerStatus.Running)
            {
                FullStop.Set();
                return;
            }

            if (!m_ServiceControl.StopService())
            {
                BeginInvoke(new MethodInvoker(() => MessageBox.Show("Error: Garvavia FLM Service failed to stop.")));
                RecordAction("ERROR: The service failed to stop.");
            }

            Thread.Sleep(100);
            BeginInvoke(new MethodInvoker(StatusUpdate));
            FullStop.Set();
        }

        /// <summary>
        /// Stops a running service only after the user agrees; Invoke blocks until the Yes/No
        /// answer is returned. Then it runs the upgrade, updates both license flags, and refreshes
        /// the icons and status text.
        /// </summary>
        private void UpgradeCommand()
        {
            if (m_ServiceControl.ServiceStatus != ServiceControllerStatus.Stopped)
            {
                if ((DialogResult)Invoke(new Func<DialogResult>(() => MessageBox.Show("The Garvavia FLM Service must be temporarily stopped to complete this operation. All currently active Floating Network Licenses will be released. Do you wish to proceed?", "Service Is Running", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation))) == DialogResult.No)
                {
                    return;
                }
                else
                {
                    if (!m_ServiceControl.StopService())
                    {
                        BeginInvoke(new MethodInvoker(() => MessageBox.Show("Failed to stop the Garvavia FLM Service. Could not open the Serial Upgrade Dialog.")));
                        RecordAction("Failed to stop the Garvavia FLM Service. Could not open the Serial Upgrade Dialog.");

                        return;
                    }
                }
            }

            // LicenseDataFound is set from the upgrade result, and UpdateDaysLabel at the end
            // recomputes both flags.
            LicenseIsVerified = VerifyUpgrade();

            LicenseDataFound = LicenseIsVerified;

            if (!LicenseIsVerified)  // A quick way to check license data errors. Rechecks quitely. 
            {
                PSLICENSE_ERRORCODE LicenseManagerPass;
                // QuietTest overwrites this initial value with the CHECK result unless the call
                // throws.
                LicenseManagerPass = (PSLICENSE_ERRORCODE)(-1);
                QuietTest(ref LicenseManagerPass);
            }
            // Bring back into previous state
            BeginInvoke(new MethodInvoker(StatusUpdate));

            // Check to see if we have the days left.
            UpdateDaysLabel();
        }

        private void AboutCommand()
        {
            // Shows the registry name and company in a modal dialog.
            AboutForm aboutForm = new AboutForm(m_UserName, m_CompanyName);
            aboutForm.ShowDialog();
        }

        /// <summary>
        /// Tells getScroll which grid's top row to read.
        /// </summary>
        private enum targetGrid
        {
            CHECK,
            FLOAT,
            HIST,
        }

        /// <summary>
        /// Passed to ReadRecordsTable; the default WEEK matches the designer's checked "Last 7
        /// Days" item, and a change takes effect on the next UpdateHistory.
        /// </summary>
        HistoryFilter histMode = HistoryFilter.WEEK;

        private void RegButton_Click(object sender, EventArgs e)
        {
            if (!m_ServiceControl.serviceExists())
            {
                MessageBox.Show("ERROR: Garvavia FLM Service is not installed!", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            m_Queue.QueueItemToProcess(Command.UPGRADE);
        }

        /// <summary>
        /// The three history filter items act as one choice: each click checks its own item,
        /// unchecks the other two and sets histMode.
        /// </summary>
        private void last7DaysToolStripMenuItem_Click(object sender, EventArgs e)
        {
            last7DaysToolStripMenuItem.Checked = true;
            last30DaysToolStripMenuItem.Checked = false;
            last90DaysToolStripMenuItem.Checked = false;
            histMode = HistoryFilter.WEEK;
        }

        private void last30DaysToolStripMenuItem_Click(object sender, EventArgs e)
        {
            last7DaysToolStripMenuItem.Checked = false;
            last30DaysToolStripMenuItem.Checked = true;
            last90DaysToolStripMenuItem.Checked = false;
            histMode = HistoryFilter.MONTH;
        }

        private void last90DaysToolStripMenuItem_Click(object sender, EventArgs e)
        {
            last7DaysToolStripMenuItem.Checked = false;
            last30DaysToolStripMenuItem.Checked = false;
            last90DaysToolStripMenuItem.Checked = true;
            histMode = HistoryFilter.QUARTER;
        }

        /// <summary>
        /// Compares registry codes with file codes, checking that the registry codes exist first.
        /// The comparison is exact and case-sensitive, so serial "AB12" against "ab12" gives the
        /// "Does not match" text.
        /// </summary>
        private void DisplayMatchStatus()
        {
            if (string.IsNullOrWhiteSpace(m_SerialNumber) || string.IsNullOrWhiteSpace(m_AccessCode))
            {
                MatchLabel.Text = "Current Registration: Not Found.";
                return;
            }
            if (string.IsNullOrWhiteSpace(file_SerialNumber) || string.IsNullOrWhiteSpace(file_AccessCode))
            {
                MatchLabel.Text = "Current Registration: No License File data to compare to.";
                return;
            }

            bool sMatch = (m_SerialNumber == file_SerialNumber);

            bool aMatch = (m_AccessCode == file_AccessCode);

            if (sMatch && aMatch)
            {
                MatchLabel.Text = "Current Registration: Matches License File.";
                return;
            }

            MatchLabel.Text = "Current Registration: Does not match License File. Please register with the codes listed above.";
        }

        /// <summary>
        /// The chosen file is parsed first and copied only if parsing succeeds; the copy overwrites
        /// the license file in the application folder, and the file codes are updated only after
        /// the copy succeeds.
        /// </summary>
        private void ImportButton_Click(object sender, EventArgs e)
        {
            OpenFileDialog flmLicense = new OpenFileDialog();

            flmLicense.Title = "Import License File";
            flmLicense.Filter = "License files (*.license)|*.license";
            flmLicense.CheckFileExists = true;
            flmLicense.CheckPathExists = true;

            if (flmLicense.ShowDialog() == DialogResult.OK)
            {
                string path_to_license = flmLicense.FileName;
                long expDate = 0;
                string serial_number = "";
                string access_code = "";
                long FORMAT_VERSION = 0;
                string CustomerName = "";

                if (new CPXML().ParseLicenseFile(new ArrayList(), ref expDate, ref serial_number, ref access_code, ref FORMAT_VERSION, ref CustomerName, path_to_license))
                {
                    try
                    {
                        File.Copy(flmLicense.FileName, AppContext.BaseDirectory + "\\DRABEREL12 Service.license", true);
                        file_SerialNumber = serial_number;
                        file_AccessCode = access_code;
                        MessageBox.Show("Imported and Read License File successfully.");
                        ValidateCodeMatch();
                    }
                    catch (IOException)
                    {
                        // After a copy failure the file codes keep their previous values.
                        MessageBox.Show("Could not import this file; check if file is in use and then try again.");
                    }
                }
                else
                {
                    MessageBox.Show("Importing license file failed. The DRABEREL12 Service.license file may be from an older version of Garvavia FLM, corrupted or in the wrong format.");
                }
            }
        }

        /// <summary>
        /// Gives the same comparison as DisplayMatchStatus as message boxes; on a mismatch it
        /// re-reads the license file, which refreshes the labels, and queues UPGRADE so the user
        /// can register again.
        /// </summary>
        private void ValidateCodeMatch()
        {
            if (string.IsNullOrWhiteSpace(m_SerialNumber) || string.IsNullOrWhiteSpace(m_AccessCode))
            {
                MessageBox.Show("FLM is not yet registered.");
                return;
            }
            if (string.IsNullOrWhiteSpace(file_SerialNumber) || string.IsNullOrWhiteSpace(file_AccessCode))
            {
                MessageBox.Show("No License File to Validate.");
                return;
            }


            if (file_SerialNumber == m_SerialNumber && file_AccessCode == m_AccessCode)
            {
                MessageBox.Show("This license file matches your current registration codes.");
            }
            else
            {
                MessageBox.Show("This license file does not match your current FLM registration. Please update your Serial Number and Access code to match the license file.");
                ReadLicenses();
                m_Queue.QueueItemToProcess(Command.UPGRADE);
            }
        }

        /// <summary>
        /// Returns the index of the grid's top visible row; an empty grid has a null TopItem, and
        /// the resulting exception gives 0, as does a negative index.
        /// </summary>
        private int getScroll(targetGrid G)
        {
            int returnVal = 0;
            try
            {
                if (G == targetGrid.CHECK)
                {
                    returnVal = CheckedOutView.TopItem.Index;
                }

                if (G == targetGrid.FLOAT)
                {
                    returnVal = LicenseList.TopItem.Index;
                }
                if (G == targetGrid.HIST)
                {
                    returnVal = HistoryView.TopItem.Index;
                }

                if (returnVal >= 0)
                {
                    return returnVal;
                }

                return 0;
            }
            catch (Exception)
            {
                return 0;
            }
        }

        /// <summary>
        /// CheckOnClick toggles Checked before Click is raised, so this stores the new state;
        /// b_trace itself follows on the next setTrace call.
        /// </summary>
        private void traceLogToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string value = "0";
            if (traceLogToolStripMenuItem.Checked)
            {
                value = "1";
            }

            Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\Garvavia\\Paths", "FLMLogActive", value);
        }

        /// <summary>
        /// Writes the Security tab to the Config registry key: one "TRUE"/"FALSE" value for each
        /// ConfigOptions name, the workgroup flag, Domain ID, Current ID, Server IP, Server Port
        /// and Transmission Mode.
        /// </summary>
        void writeConfig()
        {
            foreach (string item in ConfigOptions)
            {
                if (UserChecklist.CheckedItems.Contains(item))
                {
                    Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", item, "TRUE");
                }
                else
                {
                    Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", item, "FALSE");
                }
            }

            if (GarvaviaFLMBox.CheckedItems.Contains("GarvaviaFLM"))
            {
                Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "GarvaviaFLM", "TRUE");
            }
            else
            {
                Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "GarvaviaFLM", "FALSE");
            }

            try
            {
                string domainSid = WindowsIdentity.GetCurrent().User.AccountDomainSid.ToString();
                Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Domain ID", domainSid);
            }
            catch (Exception)
            {
                RecordAction("Domain ID Not found.");
                Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Domain ID", "");
            }

            try
            {
                string currentId = WindowsIdentity.GetCurrent().User.Translate(typeof(NTAccount)).ToString();
                Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Current ID", currentId);
            }
            catch (Exception)
            {
                Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Current ID", "");
            }

            string providedIP = IPBox.Text;
            if (providedIP == "")
            {
                Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Server IP", "0.0.0.0");
            }
            else
            {
                IPAddress address;
                if (IPAddress.TryParse(providedIP, out address))
                {
                    Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Server IP", providedIP);
                }
                else
                {
                    if (m_transmissionMode == TransmissionMode.TCPIP)
                    {
                        MessageBox.Show("Invalid IP Address; defaulting to 0.0.0.0");
                        IPBox.Text = "0.0.0.0";
                        Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Server IP", "0.0.0.0");
                    }
                }
            }

            string providedPort = PortBox.Text;
            Int32 portNumber;
            bool fail = true;
            // "80" parses but is below 1024, so in TCPIP mode the user is told, the box is reset
            // to "1024" and that is stored.
            if (Int32.TryParse(providedPort, out portNumber))
            {
                if (portNumber >= 1024)
                {
                    Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Server Port", providedPort);
                    fail = false;
                }
            }
            if (fail && m_transmissionMode == TransmissionMode.TCPIP)
            {
                MessageBox.Show("Invalid port. Must be 1024 or greater. Defaulting to 1024.");
                PortBox.Text = "1024";
                Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Server Port", "1024");
            }

            // This last write stores whatever PortBox holds at this point.
            Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Server Port", PortBox.Text);

            // The enum name is the text ReadConfig matches on the next start.
            Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Transmission Mode", m_transmissionMode.ToString());
        }

        /// <summary>
        /// If the service is running, STOP is queued and the settings are written at once; then the
        /// handler waits up to 30 s for FullStop before queuing START again.
        /// </summary>
        private void ConfigApplyButton_Click(object sender, EventArgs e)
        {
            bool wasOn = false;
            if (m_ServiceControl.ServiceIsRunning())
            {
                wasOn = true;
                m_Queue.QueueItemToProcess(Command.STOP);
            }

            writeConfig();

            if (wasOn)
            {
                FullStop.WaitOne(30000);
                m_Queue.QueueItemToProcess(Command.START);
            }
        }

        /// <summary>
        /// Restores the Security tab from the registry. The checklist is matched by item text, so
        /// each ConfigOptions name must appear exactly in UserChecklist, or IndexOf returns -1 and
        /// SetItemChecked throws.
        /// </summary>
        private void ReadConfig()
        {
            foreach (string item in ConfigOptions)
            {
                // A missing key or value reads as anything but "TRUE", so the item is left
                // unchecked.
                if ((string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", item, string.Empty) == "TRUE")
                {
                    UserChecklist.SetItemChecked(UserChecklist.Items.IndexOf(item), true);
                }
                else
                {
                    UserChecklist.SetItemChecked(UserChecklist.Items.IndexOf(item), false);
                }
            }

            if ((string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "GarvaviaFLM", string.Empty) == "TRUE")
            {
                GarvaviaFLMBox.SetItemChecked(GarvaviaFLMBox.Items.IndexOf("GarvaviaFLM"), true);
            }
            else
            {
                GarvaviaFLMBox.SetItemChecked(GarvaviaFLMBox.Items.IndexOf("GarvaviaFLM"), false);
            }

            string Ip = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Server IP", string.Empty);
            if (Ip == string.Empty)
            {
                IPBox.Text = "0.0.0.0";
            }
            else
            {
                IPBox.Text = Ip;
            }
            string port = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Server Port", string.Empty);
            if (port == string.Empty)
            {
                PortBox.Text = "1024";
            }
            else
            {
                PortBox.Text = port;
            }

            string mode = (string)Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\GARVAVIA\\FLM\\12.0\\Config", "Transmission Mode", string.Empty);
            // Setting a radio's Checked fires its CheckedChanged handler, which runs RadioSet; an
            // unknown or missing mode falls back to DOMAIN.
            if (mode == "DOMAIN")
            {
                DomainRadio.Checked = true;
                m_transmissionMode = TransmissionMode.DOMAIN;
            }
            else if (mode == "WORKGROUP")
            {
                WGRadio.Checked = true;
                m_transmissionMode = TransmissionMode.WORKGROUP;
            }
            else if (mode == "TCPIP")
            {
                PortRadio.Checked = true;
                m_transmissionMode = TransmissionMode.TCPIP;
            }
            else
            {
                DomainRadio.Checked = true;
                m_transmissionMode = TransmissionMode.DOMAIN;
            }
        }

        /// <summary>
        /// CheckedChanged fires for the radio that was cleared as well as the one that was set, so
        /// only the checked one acts.
        /// </summary>
        private void DomainRadio_CheckedChanged(object sender, EventArgs e)
        {
            if (DomainRadio.Checked)
            {
                m_transmissionMode = TransmissionMode.DOMAIN;
                RadioSet();
            }
        }

        private void WGRadio_CheckedChanged(object sender, EventArgs e)
        {
            if (WGRadio.Checked)
            {
                m_transmissionMode = TransmissionMode.WORKGROUP;
                RadioSet();

            }
        }

        private void PortRadio_CheckedChanged(object sender, EventArgs e)
        {
            if (PortRadio.Checked)
            {
                m_transmissionMode = TransmissionMode.TCPIP;
                RadioSet();

            }
        }

        /// <summary>
        /// Enables only the inputs for the selected mode: the group checklist for domain, the
        /// single checkbox for workgroup, IP and port for TCP/IP.
        /// </summary>
        private void RadioSet()
        {
            UserChecklist.Enabled = DomainRadio.Checked;
            GarvaviaFLMBox.Enabled = WGRadio.Checked;
            IPBox.Enabled = PortRadio.Checked;
            PortBox.Enabled = PortRadio.Checked;
        }

        /// <summary>
        /// Mirrors the registry trace flag; set only by setTrace.
        /// </summary>
        private bool b_trace;
        /// <summary>
        /// Minor version for the license operations; nothing in this class assigns it, so it stays
        /// 0.
        /// </summary>
        private int FLM_MINOR_VERSION;
        CLicense flmOwnLicense;
        /// <summary>
        /// Shown on its own thread by the constructor and closed in StartupForm_FormClosing.
        /// </summary>
        SplashForm m_splash;
        /// <summary>
        /// Top row indices saved by getScroll before each grid is cleared and restored after it is
        /// refilled.
        /// </summary>
        int checkoutScroll;
        int floatingScroll;
        int historyScroll;

        /// <summary>
        /// Each name is both a UserChecklist item and a registry value name under Config; the order
        /// here differs from the checklist because items are matched by text.
        /// </summary>
        string[] ConfigOptions =
        {
            "Authenticated Users",
            "Domain Guests",
            "Domain Users",
            "Everyone",
            "This Organization",
            "Other Organization",
        };

        private void ValidateButton_Click(object sender, EventArgs e)
        {
            // Runs the same comparison as after an import, using the codes already loaded.
            ValidateCodeMatch();
        }

        /// <summary>
        /// Created on first use against this assembly and cached in resourceMan.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    resourceMan = new System.Resources.ResourceManager("FLM_Service_Manager_v12.StartupForm", typeof(StartupForm).Assembly);
                }
                return resourceMan;
            }
        }

        /// <summary>
        /// While this stays null, ResourceManager lookups use the current UI culture.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public static System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        /// <summary>
        /// If the resource is missing, GetObject returns null and the cast to Point throws.
        /// </summary>
        public static Point iconSet_TrayLocation
        {
            get
            {
                return (Point)ResourceManager.GetObject("iconSet.TrayLocation", resourceCulture);
            }
        }
    }
}
