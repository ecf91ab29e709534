// The manager's window behind its licence check: built without its constructor (whose refused check
// closes it), with a service controller that changes state at once, while Windows Forms checks that
// each control is used from the thread that made it.
using System;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.Serialization;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;
using Garvavia.ComponentServices;
using Garvavia.Policies;
using Xunit;

namespace TalsaTix.Tests
{
    public class StartupFormTests
    {
        class Controller : IServiceController
        {
            public ServiceControllerStatus Status { get; set; }
            public void Start() => Status = ServiceControllerStatus.Running;
            public void Stop() => Status = ServiceControllerStatus.Stopped;
            public bool IsInstalled() => true;
            public void Refresh() { }
            public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout) { }
            public void WaitForStatus(ServiceControllerStatus desiredStatus) { }
            public void Restart() => throw new NotSupportedException();
            public void Pause() => throw new NotSupportedException();
            public void Continue() => throw new NotSupportedException();
            public bool CanPauseAndContinue => false;
            public string ServiceName => "Garvavia FLM Service v12";
        }

        const BindingFlags Private = BindingFlags.NonPublic | BindingFlags.Instance;

        static object Field(object owner, string name) => owner.GetType().GetField(name, Private).GetValue(owner);

        static object Call(object owner, string name, params object[] args) => owner.GetType().GetMethod(name, Private | BindingFlags.Public).Invoke(owner, args);

        [Fact]
        public void QueuedStop_UpdatesTheWindowOnItsThreadAndSignalsTheWaitingRestart()
        {
            var form = (StartupForm)FormatterServices.GetUninitializedObject(typeof(StartupForm));
            typeof(Form).GetConstructor(Type.EmptyTypes).Invoke(form, null);
            var controller = new Controller { Status = ServiceControllerStatus.Running };
            typeof(StartupForm).GetField("m_ServiceControl", Private).SetValue(form, new ServiceControl(controller));
            typeof(StartupForm).GetField("FullStop", Private).SetValue(form, new EventWaitHandle(false, EventResetMode.AutoReset));
            typeof(StartupForm).GetField("ReadFail", Private).SetValue(form, new DoOnlyCount(3));
            Call(form, "InitializeComponent");
            bool check = Control.CheckForIllegalCrossThreadCalls;
            Control.CheckForIllegalCrossThreadCalls = true;
            try
            {
                form.Show();   // its Load starts the command queue
                var label = (Label)Field(form, "StatusLabel");
                Assert.Equal("Running", label.Text);

                object queue = Field(form, "m_Queue");
                Type command = typeof(StartupForm).GetNestedType("Command", BindingFlags.NonPublic);
                queue.GetType().GetMethod("QueueItemToProcess").Invoke(queue, new[] { Enum.Parse(command, "STOP") });

                // A restart waits on this, on the window's thread, before it queues the start.
                Assert.True(((EventWaitHandle)Field(form, "FullStop")).WaitOne(10000));
                var clock = Stopwatch.StartNew();
                while (label.Text != "Stopped" && clock.ElapsedMilliseconds < 10000)
                    Application.DoEvents();
                Assert.Equal("Stopped", label.Text);
            }
            finally
            {
                Control.CheckForIllegalCrossThreadCalls = check;
                Call(Field(form, "m_Queue"), "Stop");
                ((System.Windows.Forms.Timer)Field(form, "updateTimer")).Stop();
                ((System.Windows.Forms.Timer)Field(form, "slowTimer")).Stop();
                form.Dispose();
            }
        }
    }
}
