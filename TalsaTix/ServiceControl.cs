using System;
using System.ServiceProcess;
using Garvavia.ComponentServices;

namespace TalsaTix
{
    /// <summary>
    /// The form's model: the state of the FLM service and its start and stop.
    /// </summary>
    public class ServiceControl
    {
        private static readonly TimeSpan StatusTimeout = TimeSpan.FromSeconds(30);
        private readonly IServiceController m_Controller;

        public ServiceControl() : this(new ServiceControllerEx("Garvavia FLM Service v12")) { }

        public ServiceControl(IServiceController controller)
        {
            m_Controller = controller;
        }

        /// <summary>The current status; one that can't be read (e.g. service not installed) is none of the defined values.</summary>
        public ServiceControllerStatus ServiceStatus
        {
            get
            {
                try
                {
                    m_Controller.Refresh();
                    return m_Controller.Status;
                }
                catch (Exception)
                {
                    return default(ServiceControllerStatus);
                }
            }
        }

        public bool serviceExists() => m_Controller.IsInstalled();

        public bool ServiceIsRunning() => ServiceStatus == ServiceControllerStatus.Running;

        public bool StartService() => Change(m_Controller.Start, ServiceControllerStatus.Running);

        /// <summary>The service reads the trace flag (FLMLogActive) itself when it starts.</summary>
        public bool StartTraceService() => StartService();

        public bool StopService() => Change(m_Controller.Stop, ServiceControllerStatus.Stopped);

        private bool Change(Action command, ServiceControllerStatus wanted)
        {
            try
            {
                command();
                m_Controller.WaitForStatus(wanted, StatusTimeout);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
