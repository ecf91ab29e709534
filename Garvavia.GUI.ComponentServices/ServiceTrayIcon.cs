using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
using System.ServiceProcess;
using Garvavia.ComponentServices;

namespace Garvavia.GUI.ComponentServices
{
	/// <summary>
	/// Tray icon representing component service status.
	/// </summary>
	public class ServiceTrayIcon : Component
	{
		private NotifyIcon m_CurrentTrayIcon = new NotifyIcon();

		private Icon m_ServiceRunningIcon;
		private Icon m_ServiceStoppedIcon;
		private Icon m_ServiceUninstalledIcon;

		private string m_ServiceName = String.Empty;
		private string m_Version = string.Empty;

		private ContextMenu m_DisabledTrayMenu = new ContextMenu();
		private ContextMenu m_RunningTrayMenu = new ContextMenu();
		private ContextMenu m_UninstalledTrayMenu = new ContextMenu();

		private ServiceStatus m_CurrentServiceStatus = ServiceStatus.ServiceUninstalled;

		private System.Windows.Forms.Timer   m_StatusCheckTimer = new System.Windows.Forms.Timer();

		private IServiceController m_ServiceController;

		private bool m_Visible = true;

		// Set when Text is given from outside; the views then keep it instead of writing their own.
		private bool m_CustomText;

		/// <summary>
		/// Status of the watched service.
		/// </summary>
		public enum ServiceStatus
		{
			ServiceRunning = 0,
			ServiceStopped = 1,
			ServiceUninstalled = 2
		}

		/// <summary>Default service controller.</summary>
		public IServiceController ServiceController
		{
			set 
			{
				m_ServiceController = value;
			}
			get
			{
				return m_ServiceController;
			}
		}

		private void WatchNamedService()
		{
			m_CurrentTrayIcon.Visible = m_Visible;

			if(m_ServiceController == null)
			{
				// A controller is built only if none was supplied through ServiceController, so an
				// injected controller is kept. The name is read now, so ServiceName must be set
				// before Enabled is turned on.
				m_ServiceController = new ServiceControllerEx(m_ServiceName);
			}

			// Removing the handler before adding it keeps one subscription when Enabled is set to
			// true more than once; without it, each extra call would add another handler and each
			// tick would check the status again.
			m_StatusCheckTimer.Tick -= new System.EventHandler(m_StatusCheckTimer_Tick);
			m_StatusCheckTimer.Tick += new System.EventHandler(m_StatusCheckTimer_Tick);
			m_StatusCheckTimer.Enabled = true;
			
			UpdateServiceStatus();
		}

		private void m_StatusCheckTimer_Tick(object sender, System.EventArgs e)
		{
			UpdateServiceStatus();
		}

		private bool CheckAndHandleUpdateWithNoController()
		{
			if(m_ServiceController == null)
			{
				m_CurrentServiceStatus = ServiceStatus.ServiceUninstalled;
				Show(ServiceStatus.ServiceUninstalled);

				return true;
			}

			return false;
		}

		private bool CheckAndHandleUpdateWithUnInstalledService()
		{
			if(!m_ServiceController.IsInstalled())
			{
				m_CurrentServiceStatus = ServiceStatus.ServiceUninstalled;
				Show(ServiceStatus.ServiceUninstalled);

				return true;
			}

			return false;
		}

		private bool CheckAndHandleUpdateWithRunningService()
		{
			if(m_ServiceController.Status == ServiceControllerStatus.Running)
			{
				m_CurrentServiceStatus = ServiceStatus.ServiceRunning;
				Show(ServiceStatus.ServiceRunning);

				return true;
			}

			return false;
		}

		/// <summary>
		/// The checks run in a fixed order: no controller, then not installed, then running, and
		/// anything else counts as stopped. Refresh comes after the null check, which it needs, and
		/// before the status reads, so they see current values.
		/// </summary>
		private void UpdateServiceStatus()
		{
			try
			{
				if(CheckAndHandleUpdateWithNoController())
				{
					return;
				}

				m_ServiceController.Refresh();

				if(CheckAndHandleUpdateWithUnInstalledService())
				{
					return;
				}

				if(CheckAndHandleUpdateWithRunningService())
				{
					return;
				}

				// Every status other than Running, including pending states such as StartPending
				// or StopPending, ends up here and shows as stopped.
				m_CurrentServiceStatus = ServiceStatus.ServiceStopped;
				Show(ServiceStatus.ServiceStopped);
			}
			catch(Exception)
			{
			}
		}

		private void ShowUninstalledView()
		{
			// Text
			if(!m_CustomText)
			{
				m_CurrentTrayIcon.Text = ServiceName + " is not installed.";
			}

			// Icon
			m_CurrentTrayIcon.Icon = m_ServiceUninstalledIcon;

			// Menu
			m_CurrentTrayIcon.ContextMenu = m_UninstalledTrayMenu;
		}

		private void ShowRunningView()
		{
			// Text
			if(!m_CustomText)
			{
				if(m_Version == string.Empty)
				{
					m_CurrentTrayIcon.Text = String.Format("{0} is running.", ServiceName);
				}
				else
				{
					m_CurrentTrayIcon.Text = String.Format("{0} is running - {1}", ServiceName, m_Version);
				}
			}

			// Icon
			m_CurrentTrayIcon.Icon = m_ServiceRunningIcon;

			// Menu
			m_CurrentTrayIcon.ContextMenu = m_RunningTrayMenu;
		}

		private void ShowStoppedView()
		{
			// Text
			if(!m_CustomText)
			{
				if(m_Version == string.Empty)
				{
					m_CurrentTrayIcon.Text = String.Format("{0} is stopped.", ServiceName);
				}
				else
				{
					m_CurrentTrayIcon.Text = String.Format("{0} is stopped - {1}", ServiceName, m_Version);
				}
			}

			// Icon
			m_CurrentTrayIcon.Icon = m_ServiceStoppedIcon;

			// Menu
			m_CurrentTrayIcon.ContextMenu = m_DisabledTrayMenu;
		}

		private void Show(ServiceStatus serviceStatus)
		{			
			// Shows the icon only at run time and only if Visible is true, so the designer never
			// puts a live icon in the notification area.
			m_CurrentTrayIcon.Visible = (!DesignMode && m_Visible);

			switch(serviceStatus)
			{
				case(ServiceStatus.ServiceUninstalled):
				{
					ShowUninstalledView();
					break;
				}
				case(ServiceStatus.ServiceRunning):
				{
					ShowRunningView();
					break;
				}
				case(ServiceStatus.ServiceStopped):
				// Any value outside the enum also falls back to the stopped view.
				default:
				{
					ShowStoppedView();
					break;
				}
			}
		}

		/// <summary>
		/// Get current service status.
		/// </summary>
		public ServiceStatus ServiceCurrentStatus
		{
			get
			{
				return m_CurrentServiceStatus;
			}
		}

		/// <summary>
		/// Restart service.
		/// </summary>
		public void RestartService()
		{
			// Uses the last status seen, not a fresh query. If no check has run yet, that status
			// is still the initial ServiceUninstalled, so the call does nothing.
			if(ServiceCurrentStatus == ServiceStatus.ServiceUninstalled)
			{
				return;
			}

			m_ServiceController.Restart();

			// Checks again at once, so the icon does not wait for the next tick after the restart.
			UpdateServiceStatus();
		}

		#region Properties

		/// <summary>
		/// Gets or sets a value indicating whether the icon is visible in the notification area of the taskbar.
		/// </summary>
		[Description("Gets or sets a value indicating whether the icon is visible in the notification area of the taskbar.")]
		[Category("Behavior")]
		[Localizable(true)]
		[DefaultValue(true)]
		public bool Visible
		{
			set 
			{
				m_Visible = value;
				// Setting a property redraws the current view straight away, which can make the
				// icon visible even before Enabled is set.
				Show(m_CurrentServiceStatus);
			}
			get
			{
				return m_Visible;
			}
		}

		/// <summary>
		/// Icon to be used for the service when it is running.
		/// </summary>
		[Category("Garvavia - Icon")]
		public Icon ServiceRunningIcon
		{
			set 
			{
				m_ServiceRunningIcon = value;

				// Show below sets the icon for the current status as well, so this assignment only
				// repeats that step.
				if(m_CurrentServiceStatus == ServiceStatus.ServiceRunning)
				{
					m_CurrentTrayIcon.Icon = m_ServiceRunningIcon;
				}
				Show(m_CurrentServiceStatus);
			}
			get
			{
				return m_ServiceRunningIcon;
			}
		}

		/// <summary>
		/// Icon to be used for the service when it is stopped.
		/// </summary>
		[Category("Garvavia - Icon")]
		public Icon ServiceStoppedIcon
		{
			set 
			{
				m_ServiceStoppedIcon = value;

				if(m_CurrentServiceStatus == ServiceStatus.ServiceStopped)
				{
					m_CurrentTrayIcon.Icon = m_ServiceStoppedIcon;
				}
				Show(m_CurrentServiceStatus);
			}
			get
			{
				return m_ServiceStoppedIcon;
			}
		}

		/// <summary>
		/// Icon to be used for the service when it is not installed.
		/// </summary>
		[Category("Garvavia - Icon")]
		public Icon ServiceUninstalledIcon
		{
			set 
			{
				m_ServiceUninstalledIcon = value;

				if(m_CurrentServiceStatus == ServiceStatus.ServiceUninstalled)
				{
					m_CurrentTrayIcon.Icon = m_ServiceUninstalledIcon;
				}
				Show(m_CurrentServiceStatus);
			}
			get
			{
				return m_ServiceUninstalledIcon;
			}
		}

		/// <summary>
		/// Context menu to be used when the service is stopped.
		/// </summary>
		[Category("Garvavia - Menu")]
		public ContextMenu DisabledTrayMenu
		{
			set 
			{	
				m_DisabledTrayMenu = value;
				Show(m_CurrentServiceStatus);
			}
			get
			{
				return m_DisabledTrayMenu;
			}
		}

		/// <summary>
		/// Context menu to be used when the service is running.
		/// </summary>	
		[Category("Garvavia - Menu")]
		public ContextMenu RunningTrayMenu
		{
			set 
			{	
				m_RunningTrayMenu = value;
				Show(m_CurrentServiceStatus);
			}
			get
			{
				return m_RunningTrayMenu;
			}
		}

		/// <summary>
		/// Context menu to be used when the service is not installed.
		/// </summary>	
		[Category("Garvavia - Menu")]
		public ContextMenu UninstalledTrayMenu
		{
			set 
			{	
				m_UninstalledTrayMenu = value;
				Show(m_CurrentServiceStatus);
			}
			get
			{
				return m_UninstalledTrayMenu;
			}
		}

		/// <summary>
		/// The service to which the tray icon is bound.
		/// </summary>
		[Category("Garvavia")]
		public string ServiceName
		{
			set 
			{
				m_ServiceName = value;
			}
			get
			{
				return m_ServiceName;
			}
		}

		/// <summary>
		/// How often, in milliseconds, to check the status of the service.
		/// </summary>
		[Description("How often, in milliseconds, to check the status of the service.")]
		[Category("Garvavia - Behavior")]
		[DefaultValue("30000")]
		public int IntervalToCheckStatus
		{
			set 
			{
				// The value goes straight to the Forms timer; the timer itself rejects values
				// below one.
				m_StatusCheckTimer.Interval = value;
			}
			get
			{
				return m_StatusCheckTimer.Interval;
			}
		}

		/// <summary>
		/// Notification area tooltip text.
		/// </summary>
		[Category("Garvavia")]
		public string Text
		{
			get 
			{
				return m_CurrentTrayIcon.Text;
			}
			set 
			{
				m_CurrentTrayIcon.Text = value;
				m_CustomText = !string.IsNullOrEmpty(value);
			}
		}

		/// <summary>
		/// Current Service/Server Version
		/// </summary>
		[Category("Garvavia")]
		public string Version
		{
			set 
			{
				m_Version = value;
			}
		}

		/// <summary>
		/// Indicates whether the tray icon is automatically watching the named service.
		/// </summary>
		public bool Enabled
		{
			// Turning this off stops the timer but keeps the controller, so the getter still
			// returns true afterwards.
			set 
			{	
				if(!value)
				{
					m_StatusCheckTimer.Enabled = false;
					return;
				}

				// With no service name set, watching never starts and the timer stays off.
				if(String.IsNullOrEmpty(m_ServiceName))
				{
					m_StatusCheckTimer.Enabled = false;
					return;
				}	
				

				WatchNamedService();
			}
			get
			{
				// Reports whether a controller exists, not whether the timer is running.
				if(m_ServiceController == null)
				{
					return false;
				}

				return true;
			}
		}

		#endregion Properties

		/// <summary>
		/// Clean up any resources being used.
		/// </summary> 
		protected override void Dispose(bool isDisposing)
		{
			if(isDisposing)
			{	
				// The icons given through the properties are disposed here. The same Icon objects
				// must not be shared with other components that still use them.
				if(m_ServiceRunningIcon != null)
				{
					m_ServiceRunningIcon.Dispose();
				}

				if(m_ServiceUninstalledIcon != null)
				{
					m_ServiceUninstalledIcon.Dispose();
				}

				if(m_ServiceStoppedIcon != null)
				{
					m_ServiceStoppedIcon.Dispose();
				}

				m_StatusCheckTimer.Dispose();
				m_CurrentTrayIcon.Dispose();
			}

			base.Dispose( isDisposing );
		}
	}
}
