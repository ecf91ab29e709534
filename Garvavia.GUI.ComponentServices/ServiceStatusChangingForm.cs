/*
 * A top-most dialog that runs a caller-supplied service action and stays open until the service
 * reaches the status that action leads to, or until 30 seconds pass. On Load it works out the
 * target status, invokes WaitCall, then starts the stopwatch and the timer. Each tick advances the
 * bar, refreshes the controller and closes the form once the status matches or the timeout is
 * reached. WaitCall must be set before the form loads; the form closes at once if WaitCall is
 * null, if the status has no target, or if the call throws.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.ServiceProcess;
using System.Windows.Forms;
using Garvavia.ComponentServices;

namespace Garvavia.GUI.ComponentServices
{
    public partial class ServiceStatusChangingForm : Form
    {
        private static readonly TimeSpan StatusTimeout = TimeSpan.FromSeconds(30);
        private readonly IServiceController m_Controller;
        private readonly Stopwatch m_WaitWatch = new Stopwatch();
        private ServiceControllerStatus m_StatusToWaitFor;
        public delegate void WaitCallDelegate();
        public WaitCallDelegate WaitCall;

        public ServiceStatusChangingForm(string message, string title, IServiceController controller)
        {
            InitializeComponent();
            m_Controller = controller;
            // Centres the label: a form 300 wide and a label 120 wide give X = 90. This runs
            // before the text is set, so Load centres it again using the width of the text.
            MessageLabel.Location = new Point(Width / 2 - MessageLabel.Width / 2, MessageLabel.Height);
            MessageLabel.Text = message;
            Text = title;
        }

        public sealed override string Text
        {
            get { return base.Text; }
            set { base.Text = value; }
        }


        private void ServiceStatusChangingForm_Shown(object sender, EventArgs e)
        {
        }

        private void ServiceStatusChangingForm_Load(object sender, EventArgs e)
        {
            MessageLabel.Location = new Point(Width / 2 - MessageLabel.Width / 2, MessageLabel.Location.Y);
            if (WaitCall == null)
            {
                Close();
                return;
            }
            // Read before WaitCall runs because the call changes the status: a Running service
            // gives Stopped, which the stop begun by WaitCall should reach.
            var controllerStatusToWaitFor = DetermineStatusToWaitFor();
            if (controllerStatusToWaitFor == null)
            {
                Close();
                return;
            }
            try
            {
                WaitCall.Invoke();
            }
            catch (Exception ex)
            {
                // The inner exception's message, when there is one, becomes the box title;
                // otherwise the form's title is used.
                MessageBox.Show(ex.Message, ex.InnerException != null ? ex.InnerException.Message : Text, MessageBoxButtons.OK);
                Close();
                return;
            }
            // The timer's ticks check the status, so the form paints and its bar moves meanwhile.
            m_StatusToWaitFor = controllerStatusToWaitFor.Value;
            m_WaitWatch.Start();
            ProgressDummyTimer.Start();
        }

        /// <summary>
        /// The status the change under way ends in, from the controller's current status; null
        /// when the current status leads to no other.
        /// </summary>
        private ServiceControllerStatus? DetermineStatusToWaitFor()
        {
            switch (m_Controller.Status)
            {
                case ServiceControllerStatus.Stopped:
                case ServiceControllerStatus.StartPending:
                case ServiceControllerStatus.Paused:
                case ServiceControllerStatus.ContinuePending:
                    return ServiceControllerStatus.Running;
                case ServiceControllerStatus.Running:
                case ServiceControllerStatus.StopPending:
                    return ServiceControllerStatus.Stopped;
                case ServiceControllerStatus.PausePending:
                    return ServiceControllerStatus.Paused;
                default:
                    return null;
            }
        }

        private void ProgressDummyTimer_Tick(object sender, EventArgs e)
        {
            // The bar wraps back to Minimum when full; with Step 1 and the default Maximum of 100,
            // one cycle takes 100 ticks.
            if (DummyProgressBar.Value == DummyProgressBar.Maximum)
                DummyProgressBar.Value = DummyProgressBar.Minimum;
            DummyProgressBar.PerformStep();
            m_Controller.Refresh();
            // Hitting the timeout closes the form the same way as reaching the status.
            if (m_Controller.Status != m_StatusToWaitFor && m_WaitWatch.Elapsed < StatusTimeout)
                return;
            ProgressDummyTimer.Stop();
            Close();
        }
    }
}
