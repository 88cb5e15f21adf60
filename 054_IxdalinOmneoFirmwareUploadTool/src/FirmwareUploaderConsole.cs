/*
 * Drives one console firmware upload from device discovery to a process exit code. UploadFirmware
 * subscribes to discovery, initializes the upload manager, and blocks until
 * OnLogicalDeviceDiscovered has seen every requested name or the grace timeout expires. It then
 * schedules one upload per firmware file, waits for OnUploadInProgress to report the start and
 * later the end, and counts the per-device results recorded by OnDeviceUploadStatus. The handlers
 * and the waiting thread share m_deviceList, m_devUploadStatus and m_bUploading. m_ResetEvent
 * serves twice: first for discovery complete, then for upload finished.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using Ixdalin.CAP.OCP;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Ixdalin.Omneo.Interfaces;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool
{
    public class FirmwareUploaderConsole : BaseClass
    {
        /// <summary>
        /// Read once when the class is first used. Without the WaitForAllNodesTimeout app setting
        /// it is 45000 ms, and a value int.Parse cannot read throws at that point.
        /// </summary>
        private static readonly int WAITFORALLNODESTIMEOUT = int.Parse(System.Configuration.ConfigurationManager.AppSettings["WaitForAllNodesTimeout"] ?? "45000"); // Grace Timeout To Wait For All Nodes To Be Discovered (app setting)
        private const int WAITFORUPLOADSTART = 30000; // Grace Timeout To Wait For Controller To Indicate Upload Progress Has Started

        private IFirmwareUploadToolSettings m_userSettings;
        private IFirmwareUploadManager m_firmwareUploadManager;

        /// <summary>
        /// Maps a firmware file path to the requested device names. Each key becomes one
        /// ScheduleUpload call.
        /// </summary>
        private IReadOnlyDictionary<string, List<string>> m_capFWToDevices;

        /// <summary>
        /// Written by OnUploadInProgress under m_uploadWaitLocker. It is true between the start and
        /// end notifications.
        /// </summary>
        private bool m_bUploading = false;

        // Discovered Devices List
        private List<string> m_allDevices = new List<string>();
        /// <summary>
        /// Maps a logical device ID to its lower-cased name. It is filled only with discovered
        /// devices whose name was requested, and several IDs may carry the same name.
        /// </summary>
        private Dictionary<ulong, string> m_deviceList = new Dictionary<ulong, string>();
        /// <summary>
        /// Holds the last reported status per tracked logical device, starting at Idle on
        /// discovery. The final tally reads it.
        /// </summary>
        private Dictionary<ulong, FirmwareUploadStatus> m_devUploadStatus = new Dictionary<ulong, FirmwareUploadStatus>();
        
        /// <summary>
        /// Auto-reset, so each Set releases one WaitOne: first the discovery wait, later the wait
        /// for the upload to end.
        /// </summary>
        private AutoResetEvent m_ResetEvent = new AutoResetEvent(false);
        private AutoResetEvent m_UploadingResetEvent = new AutoResetEvent(false);

        private object m_uploadWaitLocker = new object();

        public FirmwareUploaderConsole(IFirmwareUploadToolSettings userSettings, IFirmwareUploadManager uploadManager, IReadOnlyDictionary<string, List<string>> capFWToDevices)
        {
            if (null == userSettings)
            {
                throw new ArgumentNullException("userSettings");
            }
            if (null == uploadManager)
            {
                throw new ArgumentNullException("uploadManager");
            }
            if (null == capFWToDevices)
            {
                throw new ArgumentNullException("capFWToDevices");
            }
            // An empty mapping would leave nothing to discover or upload, so it is rejected.
            if (0 >= capFWToDevices.Count)
            {
                throw new ArgumentOutOfRangeException("capFWToDevices");
            }
            m_userSettings = userSettings;
            m_firmwareUploadManager = uploadManager;
            m_capFWToDevices = capFWToDevices;

            // Names are stored once each, in invariant lower case, just as
            // OnLogicalDeviceDiscovered lowercases discovered names. So "Amp1" and "amp1" count as
            // one requested device.
            foreach (KeyValuePair<string, List<string>> deviceList in capFWToDevices)
            {
                foreach (string device in deviceList.Value)
                {
                    if (!m_allDevices.Contains(device.ToLower(CultureInfo.InvariantCulture)))
                    {
                        m_allDevices.Add(device.ToLower(CultureInfo.InvariantCulture));
                    }
                }
            }
        }
        /// <summary>
        /// Disposes both wait events once. base.Dispose runs in finally even if that throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!Disposed)
                {
                    if (null != m_ResetEvent)
                    {
                        m_ResetEvent.Dispose();
                        m_ResetEvent = null;
                    }
                    if (null != m_UploadingResetEvent)
                    {
                        m_UploadingResetEvent.Dispose();
                        m_UploadingResetEvent = null;
                    }
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
        /// <summary>
        /// Returns 0 only when the upload started and every discovered matching device ended with
        /// UploadSucceeded. It returns -1 when discovery timed out, the upload never started, or
        /// any device failed. defaultIdentityInternal is the identity under which the PSK is looked
        /// up or stored for secure connections.
        /// </summary>
        public int UploadFirmware(string defaultIdentityInternal)
        {
            int retValue = -1;
            try
            {
                // Subscribed before Initialize so that discoveries reported from initialization
                // onward are not missed.
                m_firmwareUploadManager.LogicalDeviceDiscovered += new EventHandler<LogicalDeviceDiscoveryEventArgs>(OnLogicalDeviceDiscovered);
                
                m_firmwareUploadManager.Initialize(m_userSettings, true);

                if (m_userSettings.UseSecureConnection)
                {
                    // When no PSK is stored for the identity, the factory default is stored under
                    // it and used. Failures to store or apply the key are only logged as warnings,
                    // and the run continues.
                    byte[] psk = OcfHostInterface.Instance.GetPsk(defaultIdentityInternal);
                    if (null == psk)
                    {
                        psk = OmneoHostInterface.GetFactoryDefaultPsk();
                        if (!OcfHostInterface.Instance.AddPsk(defaultIdentityInternal, psk))
                        {
                            OcfHostInterface.LogWarning("Failed to add default PSK to OcfHostInterface");
                        }
                    }
                    if (!OcpCommandHandlerController.Instance.SetPskKey(psk))
                    {
                        OcfHostInterface.LogWarning("OcpCommandHandlerController.Instance.SetPskKey returned false");
                    }
                }
                
                // True only if OnLogicalDeviceDiscovered signalled that every requested name was
                // found before the timeout. The discovery handler is removed right after, so
                // devices appearing later are not added.
                bool bAllDiscoveredWithinGraceTime = m_ResetEvent.WaitOne(WAITFORALLNODESTIMEOUT, true);
                m_firmwareUploadManager.LogicalDeviceDiscovered -= new EventHandler<LogicalDeviceDiscoveryEventArgs>(OnLogicalDeviceDiscovered);
                if (bAllDiscoveredWithinGraceTime)
                {
                    m_firmwareUploadManager.LogicalDeviceUploadStatus += new EventHandler<GUILogicalDeviceStatusEventArgs>(OnDeviceUploadStatus);
                    m_firmwareUploadManager.LogicalDeviceConnectionStatus += new EventHandler<GUILogicalDeviceConnectionStatusEventArgs>(OnDeviceConnectionStatus);
                    m_firmwareUploadManager.UploadInProgress += new EventHandler<BooleanEventArgs>(OnUploadInProgress);

                    // OnUploadInProgress takes the same lock, so a start notification from another
                    // thread waits until all files are scheduled before m_bUploading changes.
                    lock (m_uploadWaitLocker)
                    {
                        foreach (KeyValuePair<string, List<string>> capFwToDevice in m_capFWToDevices)
                        {
                            List<ulong> logicalDeviceIds = new List<ulong>();
                            foreach (string device in capFwToDevice.Value)
                            {
                                // Every discovered logical device carrying the name is included,
                                // so a name shared by two devices schedules both.
                                foreach (KeyValuePair<ulong, string> discoveredDevice in m_deviceList)
                                {
                                    if (discoveredDevice.Value.Equals(device, StringComparison.OrdinalIgnoreCase))
                                    {
                                        logicalDeviceIds.Add(discoveredDevice.Key);
                                    }
                                }
                            }
                            m_firmwareUploadManager.ScheduleUpload(new ReadOnlyCollection<ulong>(logicalDeviceIds), capFwToDevice.Key);
                        }
                    }

                    // If the start was already reported during scheduling, the wait is skipped;
                    // otherwise it lasts at most WAITFORUPLOADSTART. On timeout no result is
                    // counted and -1 is returned.
                    if (!m_bUploading)
                    {
                        if(!m_UploadingResetEvent.WaitOne(WAITFORUPLOADSTART))
                        {
                            Console.WriteLine("Upload not started - timeout");
                        }
                    }

                    if (m_bUploading)
                    {
                        // The delegate is kept in a static field so it stays reachable while
                        // native code holds it. Registering ConsoleCtrlCheck, which always returns
                        // true, marks Ctrl-C, Ctrl-Break and close as handled, so they do not end
                        // the process mid-upload.
                        m_consoleHandler = new HandlerRoutine(ConsoleCtrlCheck);
                        try { NativeMethods.SetConsoleCtrlHandler(m_consoleHandler, true); }
                        catch (TypeLoadException) { } // Kernel32 is Windows' only: elsewhere DllNotFound/EntryPointNotFound (both TypeLoadException)
                        Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Upload started"));
                        // No timeout: only OnUploadInProgress reporting false ends this wait.
                        m_ResetEvent.WaitOne();
                        Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Upload ended"));

                        int nGoodOnes = 0;
                        // Example: three discovered devices, two with UploadSucceeded and one
                        // ending in another status, give nGoodOnes 2. That differs from
                        // m_deviceList.Count 3, so the result is FAIL and -1.
                        foreach (var kvp in m_devUploadStatus)
                        {
                            if (kvp.Value != FirmwareUploadStatus.UploadSucceeded)
                            {
                                Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Device {0} upload not successfull: {1}", m_deviceList[kvp.Key], kvp.Value));
                            }
                            else
                            {
                                Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Device {0} upload successfull", m_deviceList[kvp.Key]));
                                nGoodOnes++;
                            }
                        }

                        // Success is measured against discovered devices. Once discovery has
                        // completed, they cover every requested name.
                        if (nGoodOnes == m_deviceList.Count)
                        {
                            Console.WriteLine("Overall result: SUCCESS - all devices updated successfully");
                            retValue = 0;
                        }
                        else
                        {
                            Console.WriteLine("Overall result: FAIL - not all devices were updated successfully");
                        }
                    }

                    // Detached before the Teardown in finally. A new delegate for the same method
                    // removes the earlier subscription, because delegate equality compares target
                    // and method.
                    m_firmwareUploadManager.LogicalDeviceUploadStatus -= new EventHandler<GUILogicalDeviceStatusEventArgs>(OnDeviceUploadStatus);
                    m_firmwareUploadManager.LogicalDeviceConnectionStatus -= new EventHandler<GUILogicalDeviceConnectionStatusEventArgs>(OnDeviceConnectionStatus);
                    m_firmwareUploadManager.UploadInProgress -= new EventHandler<BooleanEventArgs>(OnUploadInProgress);
                }
                else
                {
                    // Lists the requested names that were not found. Example: with a, b and c
                    // requested and only a discovered, the message lists "b,c".
                    List<string> missingDevices = new List<string>(m_allDevices.ToArray());
                    foreach(string device in m_deviceList.Values)
                    {
                        if(missingDevices.Contains(device))
                        {
                            missingDevices.Remove(device);
                        }
                    }
                    {
                        StringBuilder sb = new StringBuilder();
                        foreach(string device in missingDevices)
                        {
                            if(0 !=sb.Length)
                            {
                                sb.Append(",");
                            }
                            sb.Append(device);
                        }
                        Console.WriteLine("Not all devices ({0}) have been discovered in time, the upload process cannot be started", sb.ToString()); 
                    }
                }
            }
            finally
            {
                // Runs on every exit path, including exceptions, so the manager is torn down even
                // when discovery timed out.
                m_firmwareUploadManager.Teardown(true, true);
            }
            return retValue;
        }

        /// <summary>
        /// Handles added devices only. The name comes from the physical device whose model ID
        /// equals the leading model ID. If none matches, the name stays null and the device is
        /// ignored, as are unrequested names and logical IDs already recorded.
        /// </summary>
        private void OnLogicalDeviceDiscovered(object sender, LogicalDeviceDiscoveryEventArgs e)
        {
            if (true == e.Added)
            {
                string deviceName = null;
                foreach (PhysicalDevice dev in e.DiscoveredDevice.PhysicalDevices.Values)
                {
                    if (dev.ModelId == e.DiscoveredDevice.LeadingModelId)
                    {
                        deviceName = dev.DeviceName.ToLower(CultureInfo.InvariantCulture);
                        break;
                    }
                }
                if (m_allDevices.Contains(deviceName) && !m_deviceList.ContainsKey(e.DiscoveredDevice.LogicalDeviceId))
                {
                    bool bNewName = !m_deviceList.ContainsValue(deviceName);
                    m_deviceList.Add(e.DiscoveredDevice.LogicalDeviceId, deviceName);
                    m_devUploadStatus.Add(e.DiscoveredDevice.LogicalDeviceId, FirmwareUploadStatus.Idle);
                    // Signals once the last name arrives. Only the first logical device reporting
                    // a name can complete the set, so the event is set once.
                    if (bNewName && m_allDevices.TrueForAll(name => m_deviceList.ContainsValue(name)))
                    {
                        Console.WriteLine("All devices have been discovered");
                        m_ResetEvent.Set();
                    }
                }

            }
        }

        /// <summary>
        /// True releases the wait for the upload start; false releases the final wait for the
        /// upload end.
        /// </summary>
        private void OnUploadInProgress(object sender, BooleanEventArgs e)
        {
            lock(m_uploadWaitLocker)
            {
                m_bUploading = e.IsSet;
            }
            if(e.IsSet)
            {
                m_UploadingResetEvent.Set();
            }
            else
            {
                m_ResetEvent.Set();
            }
        }


        /// <summary>
        /// Entries for logical devices not tracked at discovery are ignored. For tracked ones, only
        /// the latest status is kept.
        /// </summary>
        private void OnDeviceUploadStatus(object sender, GUILogicalDeviceStatusEventArgs e)
        {
            foreach (var kvp in e.Status)
            {
                if (m_devUploadStatus.ContainsKey(kvp.Key))
                {
                    m_devUploadStatus[kvp.Key] = kvp.Value;
                    Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Device {0} upload status {1}", m_deviceList[kvp.Key], kvp.Value));
                }
            }
        }

        private void OnDeviceConnectionStatus(object sender, GUILogicalDeviceConnectionStatusEventArgs e)
        {
            foreach (var kvp in e.Status)
            {
                if (m_deviceList.ContainsKey(kvp.Key))
                {
                    Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Device {0} connection status {1}", m_deviceList[kvp.Key], kvp.Value));
                }
                else
                {
                    // Untracked devices have no name, so their logical ID is printed in
                    // hexadecimal.
                    Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Device [{0:X}] connection status {1}", kvp.Key, kvp.Value));
                }
            }
        }

        /// <summary>
        /// The values follow the Windows console control codes, which skip 3 and 4.
        /// </summary>
        enum CtrlTypes
        {
            CTRL_C_EVENT = 0,
            CTRL_BREAK_EVENT,
            CTRL_CLOSE_EVENT,
            CTRL_LOGOFF_EVENT = 5,
            CTRL_SHUTDOWN_EVENT
        }

        delegate Boolean HandlerRoutine(CtrlTypes CtrlType);
        static HandlerRoutine m_consoleHandler;

        /// <summary>
        /// Returns true for every event type, reporting it as handled. Ctrl-C, Ctrl-Break and close
        /// also print a notice, while logoff and shutdown pass silently.
        /// </summary>
        private static bool ConsoleCtrlCheck(CtrlTypes ctrlType)
        {
            switch (ctrlType)
            {
                case CtrlTypes.CTRL_BREAK_EVENT: // use can try to press ctrl-break to stop the console. Warn users against that.
                case CtrlTypes.CTRL_CLOSE_EVENT: // sent when the user clicks the close button on the consoloe or end the process through the task manager.
                case CtrlTypes.CTRL_C_EVENT:
                    Console.WriteLine("Upload in progress, CTRL-BREAK disabled");
                    break;
            }
            return true;
        }
        static class NativeMethods
        {
            [DllImport("Kernel32", EntryPoint = "SetConsoleCtrlHandler")]
            [return: MarshalAs(UnmanagedType.U1)]
            public static extern bool SetConsoleCtrlHandler(HandlerRoutine Handler, [MarshalAs(UnmanagedType.U1)]bool Add);
        }

    }
}
