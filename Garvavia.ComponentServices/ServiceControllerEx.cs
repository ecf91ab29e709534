/*
 * Wraps the framework's ServiceController for one named service. It adds the description,
 * executable path and start type, read from the service's key under
 * HKLM\SYSTEM\CurrentControlSet\services, and the logon account, read and changed through WMI's
 * Win32_Service. Control calls such as Start, Stop, Pause and WaitForStatus go straight to the
 * wrapped controller. Every registry and WMI lookup is keyed by ServiceName. The registry, WMI and
 * name members catch failures and return an empty, default, null or false result instead, except
 * the StartUpMode setter, which rethrows.
 */
using System;
using System.Management;
using System.ServiceProcess;
using Microsoft.Win32;

namespace Garvavia.ComponentServices
{
    public class ServiceControllerEx : IServiceController
    {
        //Controller Section
        private string m_ServiceDescription;
        /// <summary>
        /// Each holds the last value its property read or wrote; the getters re-read the registry
        /// on every call rather than returning these.
        /// </summary>
        private string m_ServicePath;
        private ServiceStartUpMode m_ServiceStartUpMode;
        private System.ServiceProcess.ServiceController m_InternalServiceController;
        /// <summary>
        /// Name given at construction or last assigned through ServiceName.
        /// </summary>
        private string m_ServiceName;

        public ServiceControllerEx(string serviceName)
        {
            this.m_InternalServiceController = new System.ServiceProcess.ServiceController(serviceName);
            this.m_ServiceName = serviceName;
        }

        /// <summary>
        /// A service counts as installed when its registry key exists and holds a non-empty
        /// ImagePath; a missing key, a missing value or a failed read all give false.
        /// </summary>
        public bool IsInstalled()
        {
            return !string.IsNullOrEmpty(ServicePath);
        }

        public string ServiceDescription
        {
            get
            {
                try
                {
                    // The key name comes from ServiceName, which falls back to the name given when
                    // the wrapped controller throws.
                    using RegistryKey regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\services\\" + ServiceName);
                    if (regKey == null)
                        return string.Empty;
                    // A missing Description value comes back as null and the cast lets it through,
                    // so callers can get null here rather than an empty string.
                    m_ServiceDescription = (string)regKey.GetValue("Description");
                    regKey.Close();
                    return m_ServiceDescription;
                }
                catch
                {
                    m_ServiceDescription = string.Empty;
                }

                return m_ServiceDescription;
            }
        }
        public string ServicePath
        {
            get
            {
                try
                {
                    using RegistryKey regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\services\\" + ServiceName);
                    if (regKey == null)
                        return string.Empty;
                    m_ServicePath = (string)regKey.GetValue("ImagePath");
                    regKey.Close();
                    return m_ServicePath;
                }
                catch
                {
                    m_ServicePath = string.Empty;
                }

                return m_ServicePath;
            }
        }

        public ServiceStartUpMode StartUpMode
        {
            get
            {
                try
                {
                    using RegistryKey regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\services\\" + ServiceName);
                    if (regKey == null)
                        return ServiceStartUpMode.Disabled;
                    // Start is stored as a DWORD that unboxes to int; the values line up with the
                    // ServiceStartUpMode enum. A missing value throws on the cast and falls
                    // through to Manual; the key is closed either way.
                    m_ServiceStartUpMode = (ServiceStartUpMode)regKey.GetValue("Start");
                    regKey.Close();
                    return m_ServiceStartUpMode;
                }
                catch(Exception)
                {
                    m_ServiceStartUpMode = ServiceStartUpMode.Manual;
                }
                return m_ServiceStartUpMode;
            }
            set
            {
                try
                {
                    // Opening the key for writing needs administrative rights; without them the
                    // catch below leaves the value unchanged and passes the failure on.
                    using RegistryKey regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\services\\" + ServiceName,true);
                    if (regKey == null)
                        return;
                    // Stored as the enum's integer, so Automatic writes 2; reading it back sets
                    // the cached field to what the registry now holds.
                    regKey.SetValue("Start", (int)value);
                    m_ServiceStartUpMode = (ServiceStartUpMode)regKey.GetValue("Start");
                    regKey.Close();
                }
                catch
                {
                    m_ServiceStartUpMode = ServiceStartUpMode.Manual;
                    throw;
                }
            }
        }
        /// <summary>
        /// Gives the member's name, so Automatic gives "Automatic"; a value with no named member
        /// gives its number as text.
        /// </summary>
        public static string StartUpModeString(ServiceStartUpMode mode)
        {
            return mode.ToString();
        }

        /// <summary>
        /// Backslashes are doubled before quotes are escaped: a'b becomes a\'b, while escaping
        /// quotes first would give a\\'b and end the WQL string literal early. Null becomes an
        /// empty string.
        /// </summary>
        private static string EscapeWql(string value)
        {
            if (value == null)
                return string.Empty;
            return value.Replace("\\", "\\\\").Replace("'", "\\'");
        }

        public string GetServiceLogInUserName()
        {
            try
            {
                using (ManagementObjectSearcher wmiService = new ManagementObjectSearcher(new SelectQuery(String.Format("select name, startname from Win32_Service where name = '{0}'", EscapeWql(ServiceName)))))
                {
                    // Returns the startname of the first matching row; no row or any WMI failure
                    // gives null.
                    foreach (ManagementObject mgmtObj in wmiService.Get())
                    {
                        return (string)mgmtObj["startname"];
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }

            return null;
        }
        public bool SetServiceLogIn(string username, string password)
        {
            try
            {
                using (ManagementObject mgmtObj = new ManagementObject(new ManagementPath(String.Format("Win32_Service.Name='{0}'", EscapeWql(ServiceName)))))
                {
                    // Change takes eleven arguments in fixed order; the seventh and eighth are the
                    // account name and password, and the null ones leave those settings as they
                    // are.
                    var obj = mgmtObj.InvokeMethod("Change", new object[] {
                        null, null, null, null, null, null, username, password, null, null, null });

                    // The method returns zero on success; any other code, or any exception, gives
                    // false.
                    return (uint)obj == 0;
                }
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// The wrapped controller keeps this status until Refresh or a WaitForStatus call updates
        /// it.
        /// </summary>
        public ServiceControllerStatus Status => this.m_InternalServiceController.Status;

        public String ServiceName
        {
            get
            {
                string name = m_ServiceName;
                try
                {
                    name = this.m_InternalServiceController.ServiceName;
                }
                catch (Exception)
                {
                    //ignore
                }
                return name;
            }
            set
            {
                try
                {
                    this.m_InternalServiceController.ServiceName = value;
                }
                catch (NotImplementedException)
                {
                    //ignore: an invalid name still throws, before the name below is kept
                }
                // Kept even when the wrapped controller throws NotImplementedException, so the
                // getter's fallback matches the last name set.
                m_ServiceName = value;
            }
        }

        public String DisplayName
        {
            get
            {
                // Starts empty so that any failure, such as a service that cannot be found,
                // returns an empty name.
                string name = string.Empty;
                try
                {
                    name = this.m_InternalServiceController.DisplayName;
                }
                catch (Exception)
                {
                    //ignore
                }
                return name;
            }
            set
            {
                try
                {
                    this.m_InternalServiceController.DisplayName = value;
                }
                catch (Exception)
                {
                    //ignore
                }
            }
        }

        /// <summary>
        /// Only Running and Stopped are acted on; a paused or pending service is left as it is.
        /// From Running, the stop wait updates the status, so the second check sees Stopped and
        /// starts the service again. Both waits have no timeout and block until the state is
        /// reached.
        /// </summary>
        public void Restart()
        {
            if (this.m_InternalServiceController.Status == ServiceControllerStatus.Running)
            {
                this.m_InternalServiceController.Stop();
                this.m_InternalServiceController.WaitForStatus(ServiceControllerStatus.Stopped);
            }
            if (this.m_InternalServiceController.Status == ServiceControllerStatus.Stopped)
            {
                this.m_InternalServiceController.Start();
                this.m_InternalServiceController.WaitForStatus(ServiceControllerStatus.Running);
            }
        }

        public void Stop()
        {
            this.m_InternalServiceController.Stop();
        }

        public void Start()
        {
            this.m_InternalServiceController.Start();
        }

        public void Refresh()
        {
            this.m_InternalServiceController.Refresh();
        }

        public void Pause()
        {
            this.m_InternalServiceController.Pause();
        }

        public void Continue()
        {
            this.m_InternalServiceController.Continue();
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            this.m_InternalServiceController.WaitForStatus(desiredStatus, timeout);
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus)
        {
            this.m_InternalServiceController.WaitForStatus(desiredStatus);
        }

        public bool CanPauseAndContinue => this.m_InternalServiceController.CanPauseAndContinue;
    }

}
