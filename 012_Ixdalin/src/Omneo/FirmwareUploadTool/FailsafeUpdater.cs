using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;

using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Helpers.Bootp;
using Ixdalin.Omneo.Helpers.Tftp;
using Ixdalin.Omneo.Interfaces;
using Ixdalin.Windows.Native;

using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Helpers
{
    /// <summary>
    /// Recovers devices in fail-safe (bootloader) mode: puts the free private address the factory found on the
    /// network interface, gives the devices addresses of that subnet by BOOTP and serves them the fail-safe
    /// images (*.img in the fail-safe folders) by TFTP. TFTP progress is passed on as SessionProgress.
    /// </summary>
    public class FailsafeUpdater : IFailsafeUpdater
    {
        private const int BOOTP_LEASE_TIME = 60;
        private const int TFTP_PORT = 69;
        private const int TFTP_HANDLERS = 4;
        private const byte TFTP_PROGRESS_INTERVAL = 5;

        private readonly IPAddress m_address;
        private readonly IPAddress m_subnetMask;
        /// <summary>
        /// Host names of the discovered devices by IP address.
        /// </summary>
        private readonly Dictionary<string, string> m_hostNames = new Dictionary<string, string>();
        private uint m_nteContext;
        private bool m_addressAdded;
        private BootpServer m_bootpServer;
        private TftpServer m_tftpServer;

        /// <summary>
        /// Raised with the TftpProgressEventArgs of each image transfer.
        /// </summary>
        public event EventHandler<EventArgs> SessionProgress;

        /// <summary>
        /// Initializes a new instance for the given address and subnet mask.
        /// </summary>
        public FailsafeUpdater(IPAddress address, IPAddress subnetMask)
        {
            m_address = address;
            m_subnetMask = subnetMask;
        }

        /// <summary>
        /// Starts the recovery services on the given network interface.
        /// </summary>
        /// <returns>True when the services run.</returns>
        public bool Initialize(int networkInterfaceIndex, ICollection<string> failsafePaths, bool includeSubDirs)
        {
            try
            {
                if (IPRoutingTableResult.NoError != IPRoutingTableHelper.AddIPAddress(m_address, m_subnetMask, networkInterfaceIndex, out m_nteContext))
                {
                    OcfHostInterface.LogWarning("Failed to add the fail-safe address {0}", m_address);
                    return false;
                }
                m_addressAdded = true;

                m_tftpServer = new TftpServer(m_address, TFTP_PORT);
                foreach (string path in failsafePaths)
                {
                    if (Directory.Exists(path))
                    {
                        foreach (string file in Directory.GetFiles(path, "*.img", includeSubDirs ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly))
                        {
                            m_tftpServer.AddData(Path.GetFileName(file), File.ReadAllBytes(file));
                        }
                    }
                }
                m_tftpServer.SessionProgress += OnTftpSessionProgress;
                m_tftpServer.Initialize(TFTP_HANDLERS, TFTP_PROGRESS_INTERVAL);

                m_bootpServer = new BootpServer(BOOTP_LEASE_TIME, m_address);
                m_bootpServer.Initialize();
                return true;
            }
            catch (Exception ex) when (ex is DllNotFoundException || ex is EntryPointNotFoundException || ex is SocketException || ex is IOException || ex is UnauthorizedAccessException)
            {
                OcfHostInterface.LogWarning("Fail-safe recovery not available: {0}", ex.Message);
                Shutdown();
                return false;
            }
        }

        /// <summary>
        /// Stops the recovery services and removes the fail-safe address.
        /// </summary>
        public void Shutdown()
        {
            if (m_bootpServer != null)
            {
                m_bootpServer.Teardown();
                m_bootpServer = null;
            }

            if (m_tftpServer != null)
            {
                m_tftpServer.SessionProgress -= OnTftpSessionProgress;
                m_tftpServer.Teardown();
                m_tftpServer = null;
            }

            if (m_addressAdded)
            {
                IPRoutingTableHelper.DeleteIPAddress(m_nteContext);
                m_addressAdded = false;
            }
        }

        /// <summary>
        /// Registers a device announced in fail-safe mode by its host name.
        /// </summary>
        public void AddFailsafeDevice(string hostName)
        {
            OcfHostInterface.LogInfo("Fail-safe device {0} waits for recovery", hostName);
        }

        /// <summary>
        /// Gets the host name of the device with the given address, as its device information told, or null.
        /// </summary>
        public string GetFailsafeDeviceHostName(string host)
        {
            string hostName;
            lock (m_hostNames)
            {
                m_hostNames.TryGetValue(host, out hostName);
            }

            return hostName;
        }

        /// <summary>
        /// Keeps the address to host name map of the discovered devices.
        /// </summary>
        public void OnDeviceInformationReceived(object sender, PhysicalDeviceDiscoveryEventArgs e)
        {
            lock (m_hostNames)
            {
                if (e.Added)
                {
                    m_hostNames[e.DiscoveredDevice.IPAddress] = e.DiscoveredDevice.Hostname;
                }
                else
                {
                    m_hostNames.Remove(e.DiscoveredDevice.IPAddress);
                }
            }
        }

        private void OnTftpSessionProgress(object sender, TftpProgressEventArgs e)
        {
            SessionProgress?.Invoke(this, e);
        }
    }
}
