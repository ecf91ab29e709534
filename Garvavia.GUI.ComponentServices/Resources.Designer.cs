namespace Garvavia.GUI.ComponentServices
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((resourceMan == null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Garvavia.GUI.ComponentServices.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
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

        internal static string AccountHelpConfigureIndex
        {
            get
            {
                return ResourceManager.GetString("AccountHelpConfigureIndex", resourceCulture);
            }
        }

        internal static string AccountHelpConfigurePath
        {
            get
            {
                return ResourceManager.GetString("AccountHelpConfigurePath", resourceCulture);
            }
        }

        internal static string ContinuePendingServiceStatus
        {
            get
            {
                return ResourceManager.GetString("ContinuePendingServiceStatus", resourceCulture);
            }
        }

        internal static string DummyPasswordAsterisk
        {
            get
            {
                return ResourceManager.GetString("DummyPasswordAsterisk", resourceCulture);
            }
        }

        internal static string EventDetailsMessage
        {
            get
            {
                return ResourceManager.GetString("EventDetailsMessage", resourceCulture);
            }
        }

        internal static string HelpConfigureIndex
        {
            get
            {
                return ResourceManager.GetString("HelpConfigureIndex", resourceCulture);
            }
        }

        internal static string HelpTextConfigurePath
        {
            get
            {
                return ResourceManager.GetString("HelpTextConfigurePath", resourceCulture);
            }
        }

        internal static string NotInstalledServiceStatus
        {
            get
            {
                return ResourceManager.GetString("NotInstalledServiceStatus", resourceCulture);
            }
        }

        internal static string PausedServiceStatus
        {
            get
            {
                return ResourceManager.GetString("PausedServiceStatus", resourceCulture);
            }
        }

        internal static string PausePendingServiceStatus
        {
            get
            {
                return ResourceManager.GetString("PausePendingServiceStatus", resourceCulture);
            }
        }

        internal static string RunningServiceStatus
        {
            get
            {
                return ResourceManager.GetString("RunningServiceStatus", resourceCulture);
            }
        }

        internal static string ServicePausingChangeMessage
        {
            get
            {
                return ResourceManager.GetString("ServicePausingChangeMessage", resourceCulture);
            }
        }

        internal static string ServicePausingChangeTitleMessage
        {
            get
            {
                return ResourceManager.GetString("ServicePausingChangeTitleMessage", resourceCulture);
            }
        }

        internal static string ServiceResumingChangeMessage
        {
            get
            {
                return ResourceManager.GetString("ServiceResumingChangeMessage", resourceCulture);
            }
        }

        internal static string ServiceResumingChangeTitleMessage
        {
            get
            {
                return ResourceManager.GetString("ServiceResumingChangeTitleMessage", resourceCulture);
            }
        }

        internal static string ServiceStartingChangeMessage
        {
            get
            {
                return ResourceManager.GetString("ServiceStartingChangeMessage", resourceCulture);
            }
        }

        internal static string ServiceStartingChangeTitleMessage
        {
            get
            {
                return ResourceManager.GetString("ServiceStartingChangeTitleMessage", resourceCulture);
            }
        }

        internal static string ServiceStartupModeAutomatic
        {
            get
            {
                return ResourceManager.GetString("ServiceStartupModeAutomatic", resourceCulture);
            }
        }

        internal static string ServiceStartupModeBoot
        {
            get
            {
                return ResourceManager.GetString("ServiceStartupModeBoot", resourceCulture);
            }
        }

        internal static string ServiceStartupModeDisabled
        {
            get
            {
                return ResourceManager.GetString("ServiceStartupModeDisabled", resourceCulture);
            }
        }

        internal static string ServiceStartupModeManual
        {
            get
            {
                return ResourceManager.GetString("ServiceStartupModeManual", resourceCulture);
            }
        }

        internal static string ServiceStartupModeSystem
        {
            get
            {
                return ResourceManager.GetString("ServiceStartupModeSystem", resourceCulture);
            }
        }

        internal static string ServiceStoppingChangeMessage
        {
            get
            {
                return ResourceManager.GetString("ServiceStoppingChangeMessage", resourceCulture);
            }
        }

        internal static string ServiceStoppingChangeTitleMessage
        {
            get
            {
                return ResourceManager.GetString("ServiceStoppingChangeTitleMessage", resourceCulture);
            }
        }

        internal static string SetServiceAccountFailure
        {
            get
            {
                return ResourceManager.GetString("SetServiceAccountFailure", resourceCulture);
            }
        }

        internal static string StartPendingServiceStatus
        {
            get
            {
                return ResourceManager.GetString("StartPendingServiceStatus", resourceCulture);
            }
        }

        internal static string StoppedServiceStatus
        {
            get
            {
                return ResourceManager.GetString("StoppedServiceStatus", resourceCulture);
            }
        }

        internal static string UnknownServiceStatus
        {
            get
            {
                return ResourceManager.GetString("UnknownServiceStatus", resourceCulture);
            }
        }
    }
}
