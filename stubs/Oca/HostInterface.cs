// Stand-in for the outside OCA controller library (Oca.HostInterface.Interfaces): the OCP.1 host interface,
// its DNS-SD service browser and registration service, and the platform factory bases. Browsing and registering
// go to the DNS-SD stand-in of stubs/Devices (ServiceRegistry).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Stubs.Devices;

namespace Oca.HostInterface.Interfaces
{
    public enum SupportedIpControlNetwork
    {
        Ipv4 = 0,
        Ipv6 = 1,
        Ipv4AndIpv6 = 2,
    }

    /// <summary>Transport of an OCP.1 connection.</summary>
    public enum SocketNetworkProtocolType
    {
        TCP = 0,
        Tcp = TCP,
        Ocp1 = TCP,
        OneTcp = TCP,
        UDP = 1,
        IPv6dual = 2,
    }

    /// <summary>Platform services of the OCP.1 host interface: socket library and byte order, network events.</summary>
    public abstract unsafe partial class Ocp1HostInterfaceFactory : IDisposable
    {
        public abstract int StartupSocketLibrary();
        public abstract int CleanupSocketLibrary();
        public abstract ushort ConvertFromHostByteOrderToNetworkOrder(ushort hostshort);
        public abstract uint ConvertFromHostByteOrderToNetworkOrder(uint hostlong);
        public abstract ulong ConvertFromHostByteOrderToNetworkOrder(ulong hostlonglong);
        public abstract ushort ConvertFromNetworkOrderToHostByteOrder(ushort netshort);
        public abstract uint ConvertFromNetworkOrderToHostByteOrder(uint netlong);
        public abstract ulong ConvertFromNetworkOrderToHostByteOrder(ulong netlonglong);
        public abstract void HandleNetworkEvent(void* eventHandler, int eventID, byte* eventData);
        public virtual void Dispose() { }
    }

    /// <summary>Platform services of the Dante host interface.</summary>
    public abstract unsafe partial class DanteHostInterfaceFactory : IDisposable
    {
        public abstract void HandleDanteNodeEvent(void* eventHandler, int eventID, byte* eventData);
        public virtual void Dispose() { }
    }

    /// <summary>The OCP.1 host interface: owns the service browsers and the registration service.</summary>
    public sealed partial class Ocp1HostInterface : IDisposable
    {
        private static readonly object s_lock = new object();
        private static Ocp1HostInterface s_instance;

        private Ocp1HostInterface() { }

        public static Ocp1HostInterface Instance
        {
            get { lock (s_lock) return s_instance ?? (s_instance = new Ocp1HostInterface()); }
        }

        public Ocp1HostInterfaceFactory Factory { get; private set; }

        public void Initialize(Ocp1HostInterfaceFactory factory, int a, int b, int c, SupportedIpControlNetwork network)
        {
            Factory = factory;
        }

        public void Terminate() { Factory = null; }

        public void Dispose()
        {
            lock (s_lock) { if (ReferenceEquals(s_instance, this)) s_instance = null; }
        }

        public Ocp1ServiceBrowser RetrieveServiceBrowser() { return new Ocp1ServiceBrowser(); }

        public Ocp1Service RetrieveRegistrationService() { return new Ocp1Service(); }
    }

    /// <summary>A DNS-SD service: one browse result, or a service this host registers.</summary>
    public partial class Ocp1Service : IDisposable
    {
        private ServiceEntry m_registered;

        public Ocp1Service() { }

        public Ocp1Service(ServiceEntry entry, uint interfaceIndex)
        {
            Name = entry.Name; RegistrationType = entry.RegistrationType; DomainName = entry.Domain;
            HostName = entry.HostName; HostIpAddress = entry.IpAddress; Port = entry.Port;
            InterfaceIndex = interfaceIndex; TxtRecord = new ReadOnlyCollection<string>(entry.Txt.ToList());
        }

        public string Name { get; private set; }
        public string RegistrationType { get; private set; }
        public string DomainName { get; private set; }
        public string HostName { get; private set; }
        public string HostIpAddress { get; private set; }
        public ushort Port { get; private set; }
        public uint InterfaceIndex { get; private set; }
        public ReadOnlyCollection<string> TxtRecord { get; private set; } = new ReadOnlyCollection<string>(new string[0]);
        public string FullName => Name + "." + RegistrationType + DomainName;

        /// <summary>Announces a service of this host.</summary>
        public bool Register(uint interfaceIndex, string name, string registrationType, ushort port, IList<string> txt, string domain)
        {
            Unregister();
            Name = name; RegistrationType = registrationType; DomainName = domain; HostName = Environment.MachineName + ".local.";
            HostIpAddress = "127.0.0.1"; Port = port; InterfaceIndex = interfaceIndex;
            TxtRecord = new ReadOnlyCollection<string>((txt ?? new string[0]).ToList());
            m_registered = new ServiceEntry(name, registrationType, domain, HostName, HostIpAddress, port, TxtRecord);
            ServiceRegistry.Register(m_registered);
            return true;
        }

        public void Unregister()
        {
            if (m_registered != null) ServiceRegistry.Unregister(m_registered);
            m_registered = null;
        }

        public void Dispose() { Unregister(); }
    }

    public partial class ServiceBrowseReplyEventArgs : EventArgs
    {
        public ServiceBrowseReplyEventArgs(Ocp1Service service, bool serviceAdded)
        {
            Service = service; ServiceAdded = serviceAdded;
        }

        public Ocp1Service Service { get; }
        public bool ServiceAdded { get; }

        /// <summary>Set by a handler that keeps Service (and disposes it later).</summary>
        public bool KeepsServiceReference { get; set; }
    }

    /// <summary>DNS-SD browser: reports services of one type and domain as they come and go.</summary>
    public partial class Ocp1ServiceBrowser : IDisposable
    {
        private readonly List<KeyValuePair<string, string>> m_browses = new List<KeyValuePair<string, string>>();
        private uint m_interfaceIndex;
        private bool m_subscribed;

        public event EventHandler<ServiceBrowseReplyEventArgs> ServiceBrowseReply;

        /// <summary>Starts browsing; services already present are reported at once.</summary>
        public virtual bool Browse(uint interfaceIndex, string registrationType, string domain, bool resolve)
        {
            DeviceNetwork.EnsureStarted();
            lock (m_browses)
            {
                m_interfaceIndex = interfaceIndex;
                m_browses.Add(new KeyValuePair<string, string>(registrationType, domain));
                if (!m_subscribed) { ServiceRegistry.Changed += OnRegistryChanged; m_subscribed = true; }
            }
            foreach (ServiceEntry e in ServiceRegistry.Entries.Where(x => x.Matches(registrationType, domain)))
            {
                OnServiceBrowseReply(new ServiceBrowseReplyEventArgs(new Ocp1Service(e, interfaceIndex), true));
            }
            return true;
        }

        /// <summary>Asks again whether a service is there; a gone service is reported as removed.</summary>
        public virtual bool ReconfirmService(string name)
        {
            return ServiceRegistry.Entries.Any(e => string.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase) && IsBrowsed(e));
        }

        public virtual void PreTerminate()
        {
            lock (m_browses)
            {
                if (m_subscribed) { ServiceRegistry.Changed -= OnRegistryChanged; m_subscribed = false; }
            }
        }

        public virtual void Terminate(bool wait)
        {
            PreTerminate();
            lock (m_browses) m_browses.Clear();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing) Terminate(false);
        }

        protected virtual void OnServiceBrowseReply(ServiceBrowseReplyEventArgs e)
        {
            ServiceBrowseReply?.Invoke(this, e);
        }

        private bool IsBrowsed(ServiceEntry e)
        {
            lock (m_browses) return m_browses.Any(b => e.Matches(b.Key, b.Value));
        }

        private void OnRegistryChanged(object sender, ServiceChangedEventArgs e)
        {
            if (IsBrowsed(e.Entry))
            {
                OnServiceBrowseReply(new ServiceBrowseReplyEventArgs(new Ocp1Service(e.Entry, m_interfaceIndex), e.Added));
            }
        }
    }
}
