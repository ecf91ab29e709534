// Stand-in for the Windows service control manager, which this machine lacks: an IServiceController for
// one service name, hosted by Debian's mono-service. The service is installed when
// HKLM\SYSTEM\CurrentControlSet\services\<name> has an ImagePath (where ServiceControllerEx looks), the
// path of its executable. Start runs "mono-service -l:<lockfile> <executable>", which writes its pid to the
// lock file (and removes the file when it ends normally); Stop, Pause and Continue send that pid SIGTERM, SIGUSR1 and
// SIGUSR2; the status is Running while that process lives, Stopped otherwise.
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Threading;
using Microsoft.Win32;
using Garvavia.ComponentServices;

namespace ServiceControlManager
{
    public class MonoServiceController : IServiceController
    {
        private readonly string m_LockFile;
        private ServiceControllerStatus? m_Status;

        public MonoServiceController(string serviceName)
        {
            ServiceName = serviceName;
            // mono-service's script splits its arguments on spaces, so the lock file name has none.
            m_LockFile = Path.Combine(Path.GetTempPath(), serviceName.Replace(' ', '_') + ".lock");
        }

        public string ServiceName { get; }

        public bool CanPauseAndContinue => false;

        private string ImagePath =>
            Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\services\\" + ServiceName)?.GetValue("ImagePath") as string;

        public bool IsInstalled() => !string.IsNullOrEmpty(ImagePath);

        public ServiceControllerStatus Status => (m_Status ?? (m_Status = ReadStatus())).Value;

        private ServiceControllerStatus ReadStatus()
        {
            try
            {
                return Directory.Exists("/proc/" + ReadPid()) ? ServiceControllerStatus.Running : ServiceControllerStatus.Stopped;
            }
            catch (Exception) // no lock file, or its pid not written yet
            {
                return ServiceControllerStatus.Stopped;
            }
        }

        private int ReadPid() => int.Parse(File.ReadAllText(m_LockFile).Trim());

        public void Refresh() => m_Status = null;

        public void Start()
        {
            // mono-service won't start while its lock file exists; a host that ended without removing it
            // (killed, or ended from within) leaves one behind.
            if (ReadStatus() == ServiceControllerStatus.Stopped)
                File.Delete(m_LockFile);
            Process.Start(new ProcessStartInfo("mono-service", "-l:" + m_LockFile + " " + ImagePath) { UseShellExecute = false }).WaitForExit();
        }

        [DllImport("libc")]
        private static extern int kill(int pid, int signal);

        public void Stop() => kill(ReadPid(), 15);

        public void Pause() => kill(ReadPid(), 10);

        public void Continue() => kill(ReadPid(), 12);

        public void Restart()
        {
            Refresh();
            if (Status == ServiceControllerStatus.Running)
            {
                Stop();
                WaitForStatus(ServiceControllerStatus.Stopped);
            }
            Start();
            WaitForStatus(ServiceControllerStatus.Running);
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus) => WaitForStatus(desiredStatus, TimeSpan.MaxValue);

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            Stopwatch watch = Stopwatch.StartNew();
            for (Refresh(); Status != desiredStatus; Refresh())
            {
                if (watch.Elapsed > timeout)
                    throw new System.ServiceProcess.TimeoutException("Time out has expired and the operation has not been completed.");
                Thread.Sleep(250);
            }
        }
    }
}
