// The FLM service controlled through the service-manager stand-in, with mono-service hosting the built
// DRABERELServicev12.exe: the manager's ServiceControl and the tray's ServiceTrayIcon.
using System;
using System.Diagnostics;
using System.IO;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;
using Garvavia.GUI.ComponentServices;
using Microsoft.Win32;
using ServiceControlManager;
using TalsaTix;
using Xunit;

namespace ServiceControlTests
{
    public class ServiceManagerTests : IDisposable
    {
        const string Name = "Garvavia FLM Service v12", Services = "SYSTEM\\CurrentControlSet\\services\\";
        static readonly string LockFile = Path.Combine(Path.GetTempPath(), Name.Replace(' ', '_') + ".lock");
        readonly MonoServiceController m_Service = new MonoServiceController(Name);

        public ServiceManagerTests()
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Services + Name))
                key.SetValue("ImagePath", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DRABERELServicev12.exe"));
        }

        // The pid mono-service wrote to its lock file; 0 without one.
        static int HostPid() => File.Exists(LockFile) ? int.Parse(File.ReadAllText(LockFile)) : 0;

        public void Dispose()
        {
            // Ends a host a failed test left running; the FLM service's host leaves its lock file behind.
            try
            {
                using (Process host = Process.GetProcessById(HostPid()))
                {
                    host.Kill();
                    host.WaitForExit();
                }
            }
            catch (ArgumentException)
            {
            }
            File.Delete(LockFile);
            Registry.LocalMachine.DeleteSubKeyTree(Services + Name, false);
        }

        [Fact]
        public void ServiceControl_StartsAndStopsTheRegisteredService()
        {
            var control = new ServiceControl(m_Service);
            Assert.True(control.serviceExists());
            Assert.True(control.StartService());
            Assert.Equal(ServiceControllerStatus.Running, control.ServiceStatus);
            Assert.True(control.ServiceIsRunning());
            Assert.NotEqual(0, HostPid());
            Assert.True(control.StopService());
            Assert.Equal(ServiceControllerStatus.Stopped, control.ServiceStatus);
            Assert.False(control.ServiceIsRunning());
        }

        [Fact]
        public void ServiceControl_ServiceWithoutImagePathDoesNotExist()
        {
            const string other = "ServiceControlTests service without image";
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Services + other))
                key.SetValue("Description", "no ImagePath");
            try
            {
                Assert.False(new ServiceControl(new MonoServiceController(other)).serviceExists());
            }
            finally
            {
                Registry.LocalMachine.DeleteSubKeyTree(Services + other);
            }
        }

        // Pumps messages, so that the icon's timer runs, until the icon shows the given state.
        static void AssertTray(ServiceTrayIcon tray, ServiceTrayIcon.ServiceStatus status, string text)
        {
            for (var watch = Stopwatch.StartNew(); tray.ServiceCurrentStatus != status && watch.Elapsed.TotalSeconds < 30; Thread.Sleep(50))
                Application.DoEvents();
            Assert.Equal(status, tray.ServiceCurrentStatus);
            Assert.Equal(Name + text, tray.Text);
        }

        [Fact]
        public void ServiceTrayIcon_FollowsTheServiceUntilDisposedAndRestartsIt()
        {
            var tray = new ServiceTrayIcon { ServiceName = Name, ServiceController = m_Service, IntervalToCheckStatus = 100 };
            using (tray)
            {
                tray.Enabled = true;
                AssertTray(tray, ServiceTrayIcon.ServiceStatus.ServiceStopped, " is stopped.");
                m_Service.Start();
                AssertTray(tray, ServiceTrayIcon.ServiceStatus.ServiceRunning, " is running.");
                int pid = HostPid();
                tray.RestartService();
                Assert.Equal(ServiceTrayIcon.ServiceStatus.ServiceRunning, tray.ServiceCurrentStatus);
                Assert.NotEqual(pid, HostPid());
                m_Service.Stop();
                AssertTray(tray, ServiceTrayIcon.ServiceStatus.ServiceStopped, " is stopped.");
            }
            // Disposed, the icon no longer checks: the service's removal does not reach it.
            Registry.LocalMachine.DeleteSubKeyTree(Services + Name);
            for (var watch = Stopwatch.StartNew(); watch.Elapsed.TotalSeconds < 1; Thread.Sleep(50))
                Application.DoEvents();
            Assert.Equal(ServiceTrayIcon.ServiceStatus.ServiceStopped, tray.ServiceCurrentStatus);
        }
    }
}
