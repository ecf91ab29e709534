/*
 * Describes control of one Windows service: starting, stopping, pausing, restarting, waiting on
 * its status and checking it is installed. Callers can then work against the interface instead of
 * a concrete controller.
 */
using System;
using System.ServiceProcess;

namespace Garvavia.ComponentServices
{
    public interface IServiceController
    {
        void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout);
        void WaitForStatus(ServiceControllerStatus desiredStatus);
        void Restart();
        void Stop();
        void Start();
        void Refresh();
        void Pause();
        void Continue();
        bool IsInstalled();
        bool CanPauseAndContinue { get;}
        string ServiceName { get; }
        ServiceControllerStatus Status { get; }
    }
}
