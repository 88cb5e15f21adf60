// Stand-in for DNS-SD (mDNS) on this machine: the services the stand-in devices and the controller register,
// which the stubbed service browsers (Ocp1ServiceBrowser) browse.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Stubs.Devices
{
    public sealed class ServiceEntry
    {
        public ServiceEntry(string name, string registrationType, string domain, string hostName, string ipAddress, ushort port, IEnumerable<string> txt)
        {
            Name = name; RegistrationType = registrationType; Domain = domain; HostName = hostName;
            IpAddress = ipAddress; Port = port; Txt = (txt ?? Enumerable.Empty<string>()).ToList().AsReadOnly();
        }

        public string Name { get; }
        public string RegistrationType { get; }
        public string Domain { get; }
        public string HostName { get; }
        public string IpAddress { get; }
        public ushort Port { get; }
        public IList<string> Txt { get; }

        /// <summary>True if the entry answers a browse for the type and domain (trailing dots ignored; empty domain = any).</summary>
        public bool Matches(string registrationType, string domain)
        {
            return Same(RegistrationType, registrationType) && (string.IsNullOrEmpty(domain) || Same(Domain, domain));
        }

        private static bool Same(string a, string b)
        {
            return string.Equals((a ?? string.Empty).TrimEnd('.'), (b ?? string.Empty).TrimEnd('.'), StringComparison.OrdinalIgnoreCase);
        }
    }

    public sealed class ServiceChangedEventArgs : EventArgs
    {
        public ServiceChangedEventArgs(ServiceEntry entry, bool added) { Entry = entry; Added = added; }
        public ServiceEntry Entry { get; }
        public bool Added { get; }
    }

    public static class ServiceRegistry
    {
        private static readonly object s_lock = new object();
        private static readonly List<ServiceEntry> s_entries = new List<ServiceEntry>();

        public static event EventHandler<ServiceChangedEventArgs> Changed;

        public static IList<ServiceEntry> Entries
        {
            get { lock (s_lock) return s_entries.ToList(); }
        }

        public static void Register(ServiceEntry entry)
        {
            lock (s_lock)
            {
                if (s_entries.Contains(entry)) return;
                s_entries.Add(entry);
            }
            // Changed is raised on the registering thread before Register returns, and outside the
            // lock so handlers can call back into the registry; real DNS-SD browsers learn of a
            // new service asynchronously, over the network.
            Changed?.Invoke(null, new ServiceChangedEventArgs(entry, true));
        }

        public static void Unregister(ServiceEntry entry)
        {
            lock (s_lock)
            {
                if (!s_entries.Remove(entry)) return;
            }
            Changed?.Invoke(null, new ServiceChangedEventArgs(entry, false));
        }
    }
}
