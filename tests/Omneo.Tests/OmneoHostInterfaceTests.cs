using System;
using System.Collections.Generic;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Ixdalin.Omneo.HostInterface.Windows;
using Oca.HostInterface.Interfaces;
using Stubs.Devices;
using Stubs.Native;
using Xunit;

namespace Omneo.Tests
{
    public class OmneoHostInterfaceTests
    {
        [Fact]
        public void FactoryDefaultPskAndIdentityComeFromTheNativeHost()
        {
            Assert.Equal(NativeSettings.GetBytes("Omneo.FactoryDefaultPsk"), OmneoHostInterface.GetFactoryDefaultPsk());
            Assert.Equal(NativeSettings.Get("Omneo.DefaultPskIdentity"), OmneoHostInterface.DefaultPskIdentity);
        }

        [Fact]
        public void RetrievedBrowserReportsServicesOfItsTypeAndDomain()
        {
            var factory = new OmneoHostInterfaceWindowsFactory();
            OmneoHostInterface.Instance.Initialize(factory, 0, 0);
            var present = new ServiceEntry("omneo-test-1", "_ocp._tcp.", "local.", "omneo-test-1.local.", "127.0.0.1", 9470, new string[0]);
            var other = new ServiceEntry("omneo-test-2", "_oca._tcp.", "local.", "omneo-test-2.local.", "127.0.0.1", 65032, new string[0]);
            ServiceRegistry.Register(present);
            ServiceRegistry.Register(other);
            var replies = new List<ServiceBrowseReplyEventArgs>();
            try
            {
                using (OmneoServiceBrowser browser = OmneoHostInterface.Instance.RetrieveServiceBrowser())
                {
                    browser.ServiceBrowseReply += (s, e) => { lock (replies) replies.Add(e); };
                    browser.Browse(0, "_ocp._tcp.", "local.", true);
                    ServiceRegistry.Unregister(present);

                    Assert.Contains(replies, r => r.ServiceAdded && r.Service.Name == "omneo-test-1" && r.Service.Port == 9470);
                    Assert.Contains(replies, r => !r.ServiceAdded && r.Service.Name == "omneo-test-1");
                    Assert.DoesNotContain(replies, r => r.Service.Name == "omneo-test-2");
                }
            }
            finally
            {
                ServiceRegistry.Unregister(present);
                ServiceRegistry.Unregister(other);
                OmneoHostInterface.Instance.Terminate();
                OmneoHostInterface.Instance.Dispose();
                factory.Dispose();
            }
        }
    }
}
