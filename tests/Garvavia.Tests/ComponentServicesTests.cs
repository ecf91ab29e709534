using System;
using System.Diagnostics;
using Garvavia.ComponentServices;
using Microsoft.Win32;
using Xunit;

namespace Garvavia.Tests
{
    public class ComponentServicesTests
    {
        const string ServicesKey = "SYSTEM\\CurrentControlSet\\services\\";

        [Fact]
        public void ServiceControllerEx_ReadsAndWritesTheServiceRegistryKey()
        {
            string name = "GarvaviaTestService" + Guid.NewGuid().ToString("N");
            using (var key = Registry.LocalMachine.CreateSubKey(ServicesKey + name))
            {
                key.SetValue("ImagePath", "/opt/test/service.exe");
                key.SetValue("Description", "A test service");
                key.SetValue("Start", (int)ServiceStartUpMode.Manual);
            }
            try
            {
                var service = new ServiceControllerEx(name);
                Assert.True(service.IsInstalled());
                Assert.Equal("/opt/test/service.exe", service.ServicePath);
                Assert.Equal("A test service", service.ServiceDescription);
                Assert.Equal(ServiceStartUpMode.Manual, service.StartUpMode);
                service.StartUpMode = ServiceStartUpMode.Automatic;
                Assert.Equal(ServiceStartUpMode.Automatic, new ServiceControllerEx(name).StartUpMode);
                using (var key = Registry.LocalMachine.OpenSubKey(ServicesKey + name))
                    Assert.Equal(2, key.GetValue("Start"));
            }
            finally
            {
                Registry.LocalMachine.DeleteSubKeyTree(ServicesKey + name);
            }
        }

        [Fact]
        public void ServiceControllerEx_MissingServiceIsNotInstalledAndReportsDisabled()
        {
            var service = new ServiceControllerEx("GarvaviaNoSuchService" + Guid.NewGuid().ToString("N"));
            Assert.False(service.IsInstalled());
            Assert.Equal(string.Empty, service.ServiceDescription);
            Assert.Equal(ServiceStartUpMode.Disabled, service.StartUpMode);
        }

        [Fact]
        public void ServiceUtilities_IsRunningAsServiceFollowsTheSession()
        {
            Assert.Equal(Process.GetCurrentProcess().SessionId == 0, ServiceUtilities.IsRunningAsService());
        }
    }
}
