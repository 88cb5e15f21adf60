// Stand-in for OMNEO devices on the network: each device of the device list file (setting Devices.ListFile in
// stubs/Native/NativeSettings.xml) lives in this process, announces its DNS-SD service in ServiceRegistry and
// answers the OCA/OCP commands the stubbed proxies and natives hand to it, as a device would.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using Stubs.Native;

namespace Stubs.Devices
{
    /// <summary>Device state, shared by the OCA and OCP views of a device.</summary>
    public enum DeviceState
    {
        Operational,
        Updating,
        UpdateFailed,
        Failsafe,
        Error,
        /// <summary>Starting up after a host processor update (initialisation after a software update).</summary>
        Initializing,
    }

    /// <summary>Version of one device component.</summary>
    public sealed class ComponentVersion
    {
        public ComponentVersion(ushort component, uint major, uint minor, uint build)
        {
            Component = component; Major = major; Minor = minor; Build = build;
        }

        public ushort Component { get; }
        public uint Major { get; }
        public uint Minor { get; }
        public uint Build { get; }

        public static ComponentVersion Parse(ushort component, string text)
        {
            string[] p = text.Trim().Split('.');
            return new ComponentVersion(component, uint.Parse(p[0], CultureInfo.InvariantCulture),
                p.Length > 1 ? uint.Parse(p[1], CultureInfo.InvariantCulture) : 0,
                p.Length > 2 ? uint.Parse(p[2], CultureInfo.InvariantCulture) : 0);
        }

        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", Major, Minor, Build);
    }

    public sealed class DeviceStateChangedEventArgs : EventArgs
    {
        public DeviceStateChangedEventArgs(DeviceState state) { State = state; }
        public DeviceState State { get; }
    }

    /// <summary>One device of the device list.</summary>
    public sealed partial class StandInDevice
    {
        /// <summary>How long a restarting device stays off the network (as a device at least, longer than the engine's 1 s status interval).</summary>
        public static int RestartMilliseconds = 1500;

        /// <summary>How long a device takes to install (flash) an image before it restarts (as a device at least).</summary>
        public static int UpdateMilliseconds = 2000;

        /// <summary>How long a device restarted after a host processor update stays Initializing before it is Operational.</summary>
        public static int InitMilliseconds = 2000;

        private readonly object m_lock = new object();
        private readonly Dictionary<ushort, ComponentVersion> m_versions = new Dictionary<ushort, ComponentVersion>();
        private readonly Dictionary<ushort, byte[]> m_images = new Dictionary<ushort, byte[]>();
        private readonly SortedDictionary<uint, byte[]> m_pending = new SortedDictionary<uint, byte[]>();
        private ushort m_updateComponent;
        private bool m_updating;
        private bool m_verified;
        private DeviceState m_state;

        public string Name { get; set; }
        public string Protocol { get; set; }
        public string RegistrationType { get; set; }
        public string Domain { get; set; } = "local.";
        public ushort Port { get; set; }
        public uint ManufacturerCode { get; set; }
        public uint ModelId { get; set; }
        public string Serial { get; set; }
        public byte[] MacAddress { get; set; } = new byte[6];
        public string Role { get; set; } = string.Empty;
        public string InventoryCode { get; set; } = string.Empty;
        public string RevisionId { get; set; } = string.Empty;

        /// <summary>Object number of the device's OCA network and the index of its network interface.</summary>
        public uint NetworkONo { get; set; } = 0x1000;
        public uint InterfaceIndex { get; set; } = 1;

        /// <summary>In update mode (OCA StartUpdateProcess) until EndUpdateProcess or power-off.</summary>
        private bool m_updateProcess;

        public void StartUpdateProcess()
        {
            lock (m_lock) m_updateProcess = true;
        }

        /// <summary>Leaves update mode; false if the device is not in update mode.</summary>
        public bool EndUpdateProcess()
        {
            lock (m_lock)
            {
                if (!m_updateProcess) return false;
                m_updateProcess = false;
                return true;
            }
        }

        /// <summary>Owner session of the firmware manager lock, 0 if unlocked.</summary>
        public int LockedBy { get; private set; }

        public string HostName => Name + "." + Domain;
        public string IpAddress => IPAddress.Loopback.ToString();
        /// <summary>Answers OCA (an OCA device outside its updater); in the updater every device answers OCP.</summary>
        public bool IsOca => !m_inUpdater && string.Equals(Protocol, "OCA", StringComparison.OrdinalIgnoreCase);

        /// <summary>Registration type of the device's updater (bootloader), which runs host processor updates.</summary>
        public const string UpdaterRegistrationType = "_ocp-updt._tcp.";

        /// <summary>Component code of the host processor image (OcpComponent.HostProcessor).</summary>
        public const ushort HostProcessorComponent = 32;

        private bool m_inUpdater;
        public bool IsSecure => RegistrationType != null && RegistrationType.IndexOf("sec", StringComparison.OrdinalIgnoreCase) >= 0;

        /// <summary>PSK the device accepts on its secure port (the factory default key).</summary>
        public byte[] Psk => NativeSettings.GetBytes("Omneo.FactoryDefaultPsk");

        public event EventHandler<DeviceStateChangedEventArgs> StateChanged;

        /// <summary>Raised when the device restarts or goes off (sessions to it are lost).</summary>
        public event EventHandler Restarted;

        /// <summary>False while the device is off the network (PowerOff).</summary>
        public bool IsPoweredOn { get; private set; } = true;

        /// <summary>Takes connections: powered on and not in the middle of a restart.</summary>
        public bool IsReachable
        {
            get { lock (m_lock) return IsPoweredOn && !m_restarting; }
        }

        private bool m_restarting;

        /// <summary>Takes the device off the network: its service goes, open sessions are lost, connects fail.</summary>
        public void PowerOff()
        {
            lock (m_lock)
            {
                IsPoweredOn = false;
                m_updating = false;
                m_updateProcess = false;
                m_pending.Clear();
                LockedBy = 0;
            }
            ServiceRegistry.Unregister(ServiceEntry);
            Restarted?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Brings the device back: it announces its service again.</summary>
        public void PowerOn()
        {
            lock (m_lock) IsPoweredOn = true;
            ServiceRegistry.Register(ServiceEntry);
        }

        public DeviceState State
        {
            get { lock (m_lock) return m_state; }
        }

        public IList<ComponentVersion> Versions
        {
            get { lock (m_lock) return m_versions.Values.OrderBy(v => v.Component).ToList(); }
        }

        public ComponentVersion GetVersion(ushort component)
        {
            lock (m_lock) { ComponentVersion v; return m_versions.TryGetValue(component, out v) ? v : null; }
        }

        /// <summary>The image last stored for a component, or null.</summary>
        public byte[] GetImage(ushort component)
        {
            lock (m_lock) { byte[] d; return m_images.TryGetValue(component, out d) ? d : null; }
        }

        /// <summary>CRC of the stored image of a component (CRC-32, reflected 0xEDB88320, init 0xFFFFFFFF, no final XOR).</summary>
        public uint GetImageCrc(ushort component)
        {
            byte[] data = GetImage(component);
            return data == null ? 0 : Crc(data);
        }

        public void SetState(DeviceState state)
        {
            lock (m_lock)
            {
                if (m_state == state) return;
                m_state = state;
            }
            StateChanged?.Invoke(this, new DeviceStateChangedEventArgs(state));
        }

        public bool Lock(int session)
        {
            lock (m_lock)
            {
                if (LockedBy != 0 && LockedBy != session) return false;
                LockedBy = session;
                return true;
            }
        }

        public bool Unlock(int session)
        {
            lock (m_lock)
            {
                if (LockedBy != 0 && LockedBy != session) return false;
                LockedBy = 0;
                return true;
            }
        }

        /// <summary>Starts an image update of a component: the device goes to Updating and waits for image data.</summary>
        public bool BeginImageUpdate(ushort component)
        {
            lock (m_lock)
            {
                if (m_updating) return false;
                m_updating = true;
                m_verified = false;
                m_updateComponent = component;
                m_pending.Clear();
            }
            SetState(DeviceState.Updating);
            return true;
        }

        public bool AddImageData(uint id, byte[] data)
        {
            lock (m_lock)
            {
                if (!m_updating) return false;
                m_pending[id] = data;
                return true;
            }
        }

        /// <summary>Compares the CRC of the received image with the given one.</summary>
        public bool VerifyImage(uint crc)
        {
            byte[] image;
            lock (m_lock)
            {
                if (!m_updating) return false;
                image = m_pending.Values.SelectMany(b => b).ToArray();
            }
            bool ok = Crc(image) == crc;
            lock (m_lock) m_verified = ok;
            return ok;
        }

        /// <summary>Ends an update the OCP way: a verified image is installed, an unverified one dropped.</summary>
        public bool FinishImageUpdate()
        {
            bool verified;
            lock (m_lock)
            {
                if (!m_updating) return false;
                verified = m_verified;
            }
            if (verified) return EndImageUpdate();
            AbortImageUpdate();
            return false;
        }

        /// <summary>
        /// Ends the update: answered once the device has stored the image (UpdateMilliseconds); it then restarts and
        /// reports the new version.
        /// </summary>
        public bool EndImageUpdate()
        {
            byte[] image;
            ushort component;
            lock (m_lock)
            {
                if (!m_updating) return false;
                m_updating = false;
                image = m_pending.Values.SelectMany(b => b).ToArray();
                component = m_updateComponent;
                m_pending.Clear();
            }
            Thread.Sleep(UpdateMilliseconds);
            new Thread(() => Install(component, image)) { IsBackground = true, Name = Name + " install" }.Start();
            return true;
        }

        /// <summary>
        /// Starts a host processor image update: a moment after the command was answered the device restarts into
        /// its updater (announced as UpdaterRegistrationType, answering OCP), where it takes the image.
        /// </summary>
        public bool BeginHostProcessorUpdate()
        {
            if (!BeginImageUpdate(HostProcessorComponent)) return false;
            new Thread(() =>
            {
                Thread.Sleep(50);
                Restart(true);
            }) { IsBackground = true, Name = Name + " restart" }.Start();
            return true;
        }

        /// <summary>Leaves an update without storing the image.</summary>
        public void AbortImageUpdate()
        {
            lock (m_lock)
            {
                m_updating = false;
                m_pending.Clear();
            }
            SetState(DeviceState.Operational);
        }

        /// <summary>Pulls a component image by TFTP from the endpoint (a TFTP server on this machine), then installs it.</summary>
        public void BeginTftpUpdate(ushort component, string host, ushort port, string fileName)
        {
            SetState(DeviceState.Updating);
            new Thread(() =>
            {
                byte[] image = TftpClient.Get(host, port, fileName);
                if (image == null)
                {
                    SetState(DeviceState.UpdateFailed);
                    return;
                }
                Thread.Sleep(UpdateMilliseconds);
                Install(component, image);
            }) { IsBackground = true, Name = Name + " TFTP" }.Start();
        }

        /// <summary>Restarts the device (reset command).</summary>
        public void Reset()
        {
            new Thread(() =>
            {
                Restart();
                SetState(DeviceState.Operational);
            }) { IsBackground = true }.Start();
        }

        private void Install(ushort component, byte[] image)
        {
            lock (m_lock)
            {
                if (!IsPoweredOn) return;
                m_images[component] = image;
                string package, packageVersion;
                if (RpmNameAndVersion(image, out package, out packageVersion)) SetPackageVersion(package, packageVersion);
                ComponentVersion version = VersionOf(component, image);
                if (version != null)
                {
                    m_versions[version.Component] = version;
                    m_images[version.Component] = image;
                }
            }
            if (component == HostProcessorComponent) SetState(DeviceState.Initializing);
            Restart(false, component == HostProcessorComponent);
            if (component == HostProcessorComponent) Thread.Sleep(InitMilliseconds);
            SetState(DeviceState.Operational);
        }

        /// <summary>
        /// A restart: sessions are lost, the service is announced anew (the updater's, or the device's own). With a new host
        /// processor image a device listed in its updater starts up as the normal device of its protocol.
        /// </summary>
        private void Restart(bool intoUpdater = false, bool hostProcessorInstalled = false)
        {
            lock (m_lock) m_restarting = true;
            Restarted?.Invoke(this, EventArgs.Empty);
            ServiceRegistry.Unregister(ServiceEntry);
            Thread.Sleep(RestartMilliseconds);
            lock (m_lock)
            {
                LockedBy = 0;
                m_inUpdater = intoUpdater;
                if (hostProcessorInstalled && RegistrationType == UpdaterRegistrationType)
                {
                    RegistrationType = "_" + Protocol.ToLowerInvariant() + "._tcp.";
                    m_entry = null;
                }
                m_restarting = false;
            }
            if (IsPoweredOn) ServiceRegistry.Register(ServiceEntry);
        }

        /// <summary>
        /// The version an image carries: a payload that starts with the text line "VERSION major.minor.build [component]"
        /// reports that version (for the named component, else the updated one); another payload keeps the version.
        /// </summary>
        private static ComponentVersion VersionOf(ushort component, byte[] image)
        {
            const string Tag = "VERSION ";
            int end = Array.IndexOf(image, (byte)'\n');
            if (end <= Tag.Length) return null;
            string line = Encoding.ASCII.GetString(image, 0, end).Trim();
            if (!line.StartsWith(Tag, StringComparison.Ordinal)) return null;
            string[] parts = line.Substring(Tag.Length).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            try
            {
                ushort target = parts.Length > 1 ? ushort.Parse(parts[1], CultureInfo.InvariantCulture) : component;
                return ComponentVersion.Parse(target, parts[0]);
            }
            catch (FormatException) { return null; }
            catch (OverflowException) { return null; }
        }

        /// <summary>
        /// Name and "version-release" of an RPM package image (lead magic ED AB EE DB, "name-version-release" at offset 10,
        /// 66 bytes), which the device installs as an operating system component package.
        /// </summary>
        private static bool RpmNameAndVersion(byte[] image, out string name, out string version)
        {
            name = version = null;
            if (image.Length < 96 || image[0] != 0xED || image[1] != 0xAB || image[2] != 0xEE || image[3] != 0xDB) return false;
            string full = Encoding.ASCII.GetString(image, 10, 66).TrimEnd('\0');
            int release = full.LastIndexOf('-');
            int ver = release > 0 ? full.LastIndexOf('-', release - 1) : -1;
            if (ver <= 0) return false;
            name = full.Substring(0, ver);
            version = full.Substring(ver + 1);
            return true;
        }

        public static uint Crc(byte[] data)
        {
            uint crc = 0xFFFFFFFF;
            foreach (byte b in data)
            {
                crc ^= b;
                for (int k = 0; k < 8; k++) crc = (crc & 1) != 0 ? (crc >> 1) ^ 0xEDB88320 : crc >> 1;
            }
            return crc;
        }

        private ServiceEntry m_entry;
        private ServiceEntry m_updaterEntry;

        /// <summary>The DNS-SD service the device announces (its updater's while in the updater).</summary>
        public ServiceEntry ServiceEntry
        {
            get
            {
                string[] txt = { "model=" + ModelId.ToString("X8", CultureInfo.InvariantCulture), "serial=" + Serial };
                if (m_inUpdater)
                {
                    return m_updaterEntry ?? (m_updaterEntry = new ServiceEntry(Name, UpdaterRegistrationType, Domain, HostName, IpAddress, Port, txt));
                }
                return m_entry ?? (m_entry = new ServiceEntry(Name, RegistrationType, Domain, HostName, IpAddress,
                    IsSecure ? (ushort)(Port + 1) : Port, txt));
            }
        }

        internal static StandInDevice FromXml(XElement e)
        {
            var d = new StandInDevice
            {
                Name = (string)e.Attribute("Name"),
                Protocol = (string)e.Attribute("Protocol") ?? "OCA",
                RegistrationType = (string)e.Attribute("RegistrationType"),
                Domain = (string)e.Attribute("Domain") ?? "local.",
                Port = ushort.Parse((string)e.Attribute("Port"), CultureInfo.InvariantCulture),
                ManufacturerCode = uint.Parse((string)e.Attribute("ManufacturerCode") ?? "0", NumberStyles.HexNumber, CultureInfo.InvariantCulture),
                ModelId = ParseUInt((string)e.Attribute("ModelId")),
                Serial = (string)e.Attribute("Serial") ?? string.Empty,
                Role = (string)e.Attribute("Role") ?? string.Empty,
                InventoryCode = (string)e.Attribute("InventoryCode") ?? string.Empty,
                RevisionId = (string)e.Attribute("RevisionId") ?? string.Empty,
            };
            if (e.Attribute("NetworkONo") != null) d.NetworkONo = ParseUInt((string)e.Attribute("NetworkONo"));
            if (e.Attribute("InterfaceIndex") != null) d.InterfaceIndex = ParseUInt((string)e.Attribute("InterfaceIndex"));
            string mac = (string)e.Attribute("Mac");
            if (mac != null) d.MacAddress = mac.Split(':', '-').Select(x => byte.Parse(x, NumberStyles.HexNumber, CultureInfo.InvariantCulture)).ToArray();
            d.m_state = (DeviceState)Enum.Parse(typeof(DeviceState), (string)e.Attribute("State") ?? "Operational", true);
            foreach (XElement p in e.Elements("Package")) d.SetPackageVersion((string)p.Attribute("Name"), (string)p.Attribute("Version"));
            foreach (XElement c in e.Elements("Component"))
            {
                ushort id = (ushort)ParseUInt((string)c.Attribute("Id"));
                d.m_versions[id] = ComponentVersion.Parse(id, (string)c.Attribute("Version"));
            }
            return d;
        }

        private static uint ParseUInt(string s)
        {
            return s.StartsWith("0x", StringComparison.OrdinalIgnoreCase)
                ? uint.Parse(s.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
                : uint.Parse(s, CultureInfo.InvariantCulture);
        }
    }

    /// <summary>The devices of the device list file, started on first use.</summary>
    public static class DeviceNetwork
    {
        private static readonly object s_lock = new object();
        private static List<StandInDevice> s_devices;

        public static IList<StandInDevice> Devices
        {
            get
            {
                lock (s_lock)
                {
                    EnsureStarted();
                    return s_devices.ToList();
                }
            }
        }

        /// <summary>Loads the device list file of the settings unless a list is loaded; the devices then announce their services.</summary>
        public static void EnsureStarted()
        {
            lock (s_lock) if (s_devices == null) Start(NativeSettings.GetPath("Devices.ListFile"));
        }

        /// <summary>Loads the device list file and announces each device's service.</summary>
        public static void Start(string deviceListFile)
        {
            lock (s_lock)
            {
                Stop();
                s_devices = XDocument.Load(deviceListFile).Root.Elements("Device").Select(StandInDevice.FromXml).ToList();
                foreach (StandInDevice d in s_devices) ServiceRegistry.Register(d.ServiceEntry);
            }
        }

        /// <summary>Takes every device off the network.</summary>
        public static void Stop()
        {
            lock (s_lock)
            {
                if (s_devices == null) return;
                foreach (StandInDevice d in s_devices) ServiceRegistry.Unregister(d.ServiceEntry);
                s_devices = null;
            }
        }

        /// <summary>The device reached at host (name, name.domain or 127.0.0.1 with a unique port) and port.</summary>
        public static StandInDevice Find(string host, ushort port, out bool secure)
        {
            secure = false;
            string h = (host ?? string.Empty).TrimEnd('.');
            foreach (StandInDevice d in Devices)
            {
                if (!d.IsReachable) continue;
                bool nameMatch = string.Equals(h, d.Name, StringComparison.OrdinalIgnoreCase) ||
                                 string.Equals(h, d.HostName.TrimEnd('.'), StringComparison.OrdinalIgnoreCase) ||
                                 h == d.IpAddress || h == "localhost";
                if (!nameMatch) continue;
                if (port == d.Port) return d;
                if (port == d.Port + 1) { secure = true; return d; }
            }
            return null;
        }
    }
}
