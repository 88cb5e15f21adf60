/*
 * Runs the firmware upload main window. During splash-screen start-up it finds a network
 * interface, creates the failsafe updater and the upload manager, and then shows one tab for each
 * discovered device model, each holding a DeviceUploadControl that lists that model's devices.
 * Upload-manager notifications arrive on other threads. OnEventReceived puts them in a queue, a
 * background thread drains the queue in ProcessEvents, and each handler moves its work onto the UI
 * thread with Invoke. The model, logical-device and physical-device dictionaries route events to
 * controls and are guarded by m_locker. A one-second timer repaints the selected tab only after a
 * handler or a control has flagged a refresh. Saving the options tears down the back end and
 * initializes it again.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Permissions;
using System.Threading;
using System.Windows.Forms;
using Ixdalin.CAP.OCP;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.FirmwareUploadTool.UI.Controls;
using Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs;
using Ixdalin.Omneo.Gui;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Ixdalin.Omneo.Interfaces;
using Oca.HostInterface.Interfaces;
using Ixdalin.Windows.Native;
using Ixdalin.Omneo.Helpers.Tftp;
using Ixdalin.Omneo.Helpers;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
    public partial class Mainwindow : SplashScreenBaseMainForm
    {
        // Total number of initialization steps (used for progress message notification during initialization)
        // It is important that this value is maintained correctly if the initialization process changes.
        private const uint NUMBER_OF_INITIALZATION_STEPS = 6;

        // Private member data
        private Dictionary<string, TabPage> m_modelTabs = new Dictionary<string, TabPage>();
        /// <summary>
        /// Maps a model name to the control on that model's tab. It always holds the same keys as
        /// m_modelTabs, because OnLogicalDeviceDiscovered adds to both at once and
        /// CloseUploadControls clears both.
        /// </summary>
        private Dictionary<string, DeviceUploadControl> m_modelDevices = new Dictionary<string, DeviceUploadControl>();
        /// <summary>
        /// Maps a logical device id to the control of the model it was first reported under.
        /// Logical status and progress events use it. An id is added only once, so a later report
        /// under another model does not move it.
        /// </summary>
        private Dictionary<ulong, DeviceUploadControl> m_logicalDevices = new Dictionary<ulong, DeviceUploadControl>();
        /// <summary>
        /// Maps each physical device id of a discovered logical device to its model's control.
        /// Component status and progress events are routed through this map instead of the logical
        /// one.
        /// </summary>
        private Dictionary<ulong, DeviceUploadControl> m_physicalDevices = new Dictionary<ulong, DeviceUploadControl>();

        /// <summary>
        /// The number shown as "step N" in splash messages. InitializeForm resets it to 1 and each
        /// start-up phase increments it before reporting.
        /// </summary>
        private uint m_currentInitializationStep;
        /// <summary>
        /// Column widths by column index, shared by every upload control. OnColumnSizeChanged
        /// writes it back to the user settings on each resize.
        /// </summary>
        private int[] m_columnWidths;
        /// <summary>
        /// Column visibility flags by column index. Twelve entries are expected, because
        /// OnSelectColumnsTSMIClicked copies exactly 12.
        /// </summary>
        private bool[] m_columnsVisible;
        /// <summary>
        /// Guards the four dictionaries. Callers copy the values they need under the lock and call
        /// into the controls after releasing it.
        /// </summary>
        private object m_locker = new object();
        /// <summary>
        /// When false, component upload events are not subscribed, the show-all-components and
        /// available-uploaders menu items are hidden, and column 8 is hidden.
        /// </summary>
        private bool m_bAdvancedMode;
        /// <summary>
        /// Created with the form and kept for its whole lifetime. It is hidden when the form closes
        /// and is shown again from the View menu.
        /// </summary>
        private LoggingWindow m_loggingWindow = new LoggingWindow();
        private FailsafeDevicesWindow m_failsafeDevicesWindow = new FailsafeDevicesWindow();
        /// <summary>
        /// Created in OnFormLoad and disposed in OnFormClosing. It is null until the form loads,
        /// which is why the paint handler checks it.
        /// </summary>
        private LinearGradientBrush m_ixdalinBlueBrush;
        /// <summary>
        /// Set by the UI-thread event handlers and by the timer's poll of the controls.
        /// OnRefreshTimerTick clears it after invalidating the selected tab.
        /// </summary>
        private bool m_bRefreshRequired;
        /// <summary>
        /// A Windows Forms timer, so its Tick handler runs on the UI thread and can touch controls
        /// directly.
        /// </summary>
        private System.Windows.Forms.Timer m_refreshTimer;
        /// <summary>
        /// Runs ProcessEvents. Initialize creates it, but starts it only when the main window
        /// already exists; otherwise OnShown starts it.
        /// </summary>
        private System.Threading.Thread m_eventHandlerThread;
        /// <summary>
        /// Keeps the ProcessEvents loop running. The loop clears it when Dequeue throws
        /// InvalidOperationException.
        /// </summary>
        private bool m_bEventHandlerRunning;
        /// <summary>
        /// Holds notification arguments from the upload manager until the event thread takes them.
        /// Each call to Initialize replaces it with a new queue.
        /// </summary>
        private BlockingQueue<EventArgs> m_eventQueue;
        private IFirmwareUploadToolGuiSettings m_userSettings;
        /// <summary>
        /// Initialize does its work only while this is false and sets it to true at the end.
        /// </summary>
        private bool m_bInitialized;
        private IFirmwareUploadFactory m_firmwareUploadFactory;
        private IFirmwareUploadManager m_firmwareUploadManager;
        /// <summary>
        /// The identity name that is always added to the settings' identity list and used as the
        /// fallback UI selection.
        /// </summary>
        private string m_defaultIdentityExternal;
        /// <summary>
        /// The identity under which the factory default PSK is looked up and, if missing, stored in
        /// Initialize.
        /// </summary>
        private string m_defaultIdentityInternal;
        /// <summary>
        /// Device-name filter from the command line. It stays null when no names were given, and
        /// null means every device name is accepted.
        /// </summary>
        private List<string> m_deviceNames;
        /// <summary>
        /// Model-id filter from the command line. It stays null when no ids were given, and null
        /// means every leading model id is accepted.
        /// </summary>
        private List<ulong> m_modelIds;
        /// <summary>
        /// Created by the factory in InitializeForm. ProcessEvents passes physical device discovery
        /// events to it, and its TFTP session progress updates the failsafe window.
        /// </summary>
        private IFailsafeUpdater m_failsafeUpdater;

        // Dialogue windows
        private OptionsWindow m_optionsWindow;
        /// <summary>
        /// Created once in the constructor and shown again each time About is chosen.
        /// </summary>
        private AboutBox m_aboutBox;
        /// <summary>
        /// Holds the dialog only while it is open. It is set back to null after ShowDialog returns.
        /// </summary>
        private AvailableFirmwareWindow m_availableFirmwareWindow;
        private AvailableUploadersWindow m_availableUploadersWindow;
        /// <summary>
        /// Holds the dialog while it is open. OnUploadButtonClicked disposes it and sets it back to
        /// null.
        /// </summary>
        private SelectFirmwareWindow m_selectFirmwareWindow;

        #region Event handling

        /// <summary>
        /// Events
        /// Implementation differs from default because we need to protect it from
        /// simultanous access by multiple threads.
        /// </summary>
        private EventHandler<Gui.ProgressMessageEventArgs> m_progressMessageEvent;
        /// <summary>
        /// The add and remove accessors use a lock-free compare-and-swap loop on
        /// m_progressMessageEvent, so concurrent subscribe and unsubscribe calls cannot overwrite
        /// each other's changes.
        /// </summary>
        public override event EventHandler<Gui.ProgressMessageEventArgs> ProgressMessageEvent
        {
            // Combines the handler with a snapshot of the field. CompareExchange stores the result
            // only if the field still holds that snapshot; otherwise the loop retries with the
            // value another thread stored.
            add
            {
                EventHandler<Gui.ProgressMessageEventArgs> currentHandler;
                EventHandler<Gui.ProgressMessageEventArgs> previousHandler;
                currentHandler = this.m_progressMessageEvent;
                do
                {
                    previousHandler = currentHandler;
                    EventHandler<Gui.ProgressMessageEventArgs> newHandler = (EventHandler<Gui.ProgressMessageEventArgs>)Delegate.Combine(previousHandler, value);
                    // CompareExchange returns the value it found in the field. If that is the
                    // snapshot, the swap took place and the loop condition ends the loop.
                    currentHandler = System.Threading.Interlocked.CompareExchange<EventHandler<Gui.ProgressMessageEventArgs>>(ref this.m_progressMessageEvent, newHandler, previousHandler);
                }
                while ((object)currentHandler != (object)previousHandler);
            }
            // Uses the same retry loop as add, but with Delegate.Remove. Removing a handler that
            // was never added leaves the list as it was, and removing the last handler leaves the
            // field null.
            remove
            {
                EventHandler<Gui.ProgressMessageEventArgs> currentHandler;
                EventHandler<Gui.ProgressMessageEventArgs> previousHandler;
                currentHandler = this.m_progressMessageEvent;
                do
                {
                    previousHandler = currentHandler;
                    EventHandler<Gui.ProgressMessageEventArgs> newHandler = (EventHandler<Gui.ProgressMessageEventArgs>)Delegate.Remove(previousHandler, value);
                    currentHandler = System.Threading.Interlocked.CompareExchange<EventHandler<Gui.ProgressMessageEventArgs>>(ref this.m_progressMessageEvent, newHandler, previousHandler);
                }
                while ((object)currentHandler != (object)previousHandler);
            }
        }

        #endregion

        /// <summary>
        /// Returns the device control for the selected tab.
        /// </summary>
        private DeviceUploadControl SelectedUploadControl
        {
            // The selected tab's Tag holds its upload control, set when the tab was created. The
            // result is null when no tab is selected or the Tag is not a DeviceUploadControl.
            get
            {
                DeviceUploadControl uploadControl = null;

                TabPage selectedTab = m_tcDevices.SelectedTab;
                if (selectedTab != null)
                {
                    uploadControl = selectedTab.Tag as DeviceUploadControl;
                }

                return uploadControl;
            }
        }

        /// <summary>
        /// Returns the name of the device model on the selected tab page.
        /// </summary>
        private string SelectedModelName
        {
            // Finds the selected tab in m_modelTabs by reference and returns its key. The result
            // is an empty string when no tab is selected or the tab is not in the dictionary.
            get
            {
                TabPage selectedTab = m_tcDevices.SelectedTab;
                if (selectedTab != null)
                {
                    foreach (KeyValuePair<string, TabPage> kvp in m_modelTabs)
                    {
                        if (selectedTab == kvp.Value)
                        {
                            return kvp.Key;
                        }
                    }
                }

                return string.Empty;
            }
        }

        /// <summary>
        /// Calls only InitializeComponent. The public constructor does not, and leaves control
        /// creation to InitializeForm.
        /// </summary>
        private Mainwindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Only stores settings and arguments and builds the About box. Controls, the network back
        /// end and threads are created later by InitializeForm.
        /// </summary>
        public Mainwindow(IFirmwareUploadToolGuiSettings userSettings, IFirmwareUploadFactory firmwareUploadFactory,
            string toolName, Assembly assemblyInfo, string defaultIdentityExternal, string defaultIdentityInternal,
            bool bAdvancedMode, string identity, string[] deviceNames, ulong[] modelIds)
        {
            m_defaultIdentityExternal = defaultIdentityExternal;
            m_defaultIdentityInternal = defaultIdentityInternal;

            m_bInitialized = false;

            m_userSettings = userSettings;
            m_firmwareUploadFactory = firmwareUploadFactory;
            m_aboutBox = new AboutBox(toolName, assemblyInfo);

            m_bAdvancedMode = bAdvancedMode;

            // Explicitly passed on command-line overrides other settings
            if (!string.IsNullOrEmpty(identity))
            {
                // A known identity name selects that identity and turns secure connection on. An
                // unknown name turns secure connection off and leaves the selected identity
                // unchanged.
                if (m_userSettings.Identities.Contains(identity))
                {
                    m_userSettings.SelectedIdentityUI = identity;
                    m_userSettings.UseSecureConnection = true;
                }
                else
                {
                    m_userSettings.UseSecureConnection = false;
                }
            }

            // A null or empty array leaves the filter null, which OnLogicalDeviceDiscovered treats
            // as accepting every device name.
            if (deviceNames != null && deviceNames.Length > 0)
            {
                m_deviceNames = new List<string>(deviceNames);
            }

            // A null or empty array leaves the filter null, so no model-id filtering is applied.
            if (modelIds != null && modelIds.Length > 0)
            {
                m_modelIds = new List<ulong>(modelIds);
            }

            // Since these settings may have come from the command line, save in case useful
            m_userSettings.Store();
        }

        #region Initialization
        /// <summary>
        /// Called while the splash screen shows. It returns false when no interface is found, when
        /// the interface has no suitable IPv4 address, or when the failsafe updater cannot be
        /// created. The two network cases are reported to the user through the factory. On failure
        /// Initialize is not called, so the upload manager and event thread are not set up.
        /// </summary>
        public override bool InitializeForm()
        {
            // The steps add up to NUMBER_OF_INITIALZATION_STEPS on success: 1 windows, 2 network
            // interface, 3 failsafe, 4 update, 5 background in Initialize, 6 user settings in
            // Initialize.
            m_currentInitializationStep = 1;
            SendProgressMessage(Properties.Resources.SplashStatusInitializingWindows);
            // Must come before any use of m_btnUpload, m_pbIxdalinLogo or the other designer
            // fields below, because this call creates them.
            InitializeComponent();

            m_btnUpload.Enabled = false;
            m_pbIxdalinLogo.Image = Properties.Resources.LogoSmall;
            this.Icon = Properties.Resources.UploadToolIcon;

            // Showing and then hiding each window makes Windows Forms create its handle now. The
            // windows stay invisible until chosen from the View menu or, for the failsafe window,
            // until a failsafe device is discovered.
            m_loggingWindow.Show();
            m_loggingWindow.Hide();
            m_failsafeDevicesWindow.Show();
            m_failsafeDevicesWindow.Hide();

            // Grab columns size and visibility settings
            m_columnWidths = m_userSettings.ColumnWidths;
            // Both arrays are taken from the settings. The visibility array is used as saved
            // whenever the widths array has at least 12 entries.
            m_columnsVisible = m_userSettings.ColumnsVisible;
            // Fewer than 12 saved widths replaces both arrays with defaults: every width becomes
            // 100, and only columns 0, 9, 10 and 11 start visible.
            if (m_columnWidths.Length < 12) // Back-compatibility for < 12 saved settings
            {
                // If no saved settings, use default settings
                m_columnWidths = new int[] { 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100 };
                m_columnsVisible = new bool[] { true, false, false, false, false, false, false, false, false, true, true, true };
            }
            // The forced entries override both saved and default values. Indexes 0, 9, 10 and 11
            // end up true, and index 8 follows the advanced-mode flag.
            m_columnsVisible[0] = true; // Device name is always visible
            m_columnsVisible[8] = m_bAdvancedMode; // Active firmware is visible only in full mode
            m_columnsVisible[9] = true; // Connection Status is always visible
            m_columnsVisible[10] = true; // Discover Time is always visible
            m_columnsVisible[11] = true; // Set overall status column

            // Inserting at index 0 puts the external default identity first in the list when it is
            // missing. An existing entry is not moved.
            if (!m_userSettings.Identities.Contains(m_defaultIdentityExternal)) 
            {
                // Always add the factory default to the list
                m_userSettings.Identities.Insert(0, m_defaultIdentityExternal);
            }

            m_currentInitializationStep++;
            SendProgressMessage(Properties.Resources.SplashStatusInitializingNIC);

            string hostName = string.Empty;
            string nicMacAddress = string.Empty;
            UnicastIPAddressInformationCollection addressCollection = null;
            // The factory returns the interface index and fills in the host name, MAC address and
            // unicast address list through out parameters. This method treats an index of 0 as
            // meaning that no interface was found.
            int dectectedNetworkIndex = this.m_firmwareUploadFactory.GetNetworkInterfaceIndex(m_userSettings, out hostName, out nicMacAddress, out addressCollection);
            bool initializationSucceeded = true;
            if (dectectedNetworkIndex != 0)
            {
                // Stores the detected index in the settings so the upload manager created below
                // reads the same interface.
                m_userSettings.NetworkInterfaceIndex = dectectedNetworkIndex;

                IPAddress tcpipAddress = null;
                if (addressCollection != null)
                {
                    m_currentInitializationStep++;
                    SendProgressMessage(Properties.Resources.SplashStatusInitializingFailsafe);

                    // Takes the first IPv4 address that lies outside the tool's own failsafe
                    // range. For example, with the list [IPv6 link-local, a failsafe-range IPv4, a
                    // normal IPv4], the third address is chosen. IPv6 addresses are never chosen.
                    foreach (UnicastIPAddressInformation unicastIPAddressInformation in addressCollection)
                    {
                        if (unicastIPAddressInformation.Address != null &&
                            AddressFamily.InterNetwork == unicastIPAddressInformation.Address.AddressFamily &&
                            !IPRoutingTableHelper.IsOwnFailsafeRange(unicastIPAddressInformation.Address))
                        {
                            tcpipAddress = unicastIPAddressInformation.Address;
                            break;
                        }
                    }
                    if (tcpipAddress != null)
                    {
                        // The updater is hooked up whenever the factory returns one, even if the
                        // call reports failure. The upload manager is created only when the call
                        // succeeds.
                        initializationSucceeded = this.m_firmwareUploadFactory.CreateFailsafeUpdater(tcpipAddress,
                            hostName, out m_failsafeUpdater);
                        if (m_failsafeUpdater != null)
                        {
                            m_failsafeUpdater.SessionProgress += new EventHandler<EventArgs>(OnSessionProgress);
                        }
                        if (initializationSucceeded)
                        {
                            m_currentInitializationStep++;
                            SendProgressMessage(Properties.Resources.SplashStatusInitializingUpdate);

                            /// Create the class IFirmwareUploadManager that is referenced by the GUI
                            m_firmwareUploadManager = this.m_firmwareUploadFactory.CreateFirmwareUploadManager(m_userSettings,
                                 tcpipAddress, m_failsafeUpdater, nicMacAddress);
                            
                            // Physical device information goes through OnEventReceived like the
                            // other notifications, so ProcessEvents hands it to the failsafe
                            // updater on the event thread.
                            m_firmwareUploadManager.DeviceInformationReceived += new EventHandler<PhysicalDeviceDiscoveryEventArgs>(OnEventReceived);
                        }
                    }
                    else
                    {
                       // The interface has addresses, but none is an IPv4 address outside the
                       // failsafe range.
                       this.m_firmwareUploadFactory.UserNotifyNetworkInterfaceNotOperational(hostName);
                        initializationSucceeded = false;
                    }
                }
                else
                {
                    // The factory returned no address collection for the detected interface.
                    this.m_firmwareUploadFactory.UserNotifyNetworkInterfaceNotOperational(hostName);
                    initializationSucceeded = false;
                }
            }
            else
            {
                // The detected index was 0.
                this.m_firmwareUploadFactory.UserNotifyNoNetworkInterfaceOperational(hostName);
                initializationSucceeded = false;
            }
            
            if (initializationSucceeded)
            {
                // Passes mainwindowCreated as false because the form is not shown yet. OnShown
                // starts the event thread later, and events raised before then wait in the queue.
                Initialize(true, false);
            }
            // A blank message is sent as empty text, which clears the splash status line.
            SendProgressMessage(string.Empty);
            return initializationSucceeded;
        }

        /// <summary>
        /// Handles TFTP session progress from the failsafe updater. It marks the host as Recovering
        /// in the failsafe window when the updater can resolve the host to a name. Other argument
        /// types and unresolved hosts are ignored.
        /// </summary>
        private void OnSessionProgress(object sender, EventArgs e)
        {
            TftpProgressEventArgs tftpProgressEventArgs = e as TftpProgressEventArgs;
            if (tftpProgressEventArgs != null)
            {
                if (m_failsafeDevicesWindow != null)
                {
                    // Get the hostname if it is known
                    String hostname = m_failsafeUpdater.GetFailsafeDeviceHostName(tftpProgressEventArgs.Host);
                    if (!(string.IsNullOrEmpty(hostname)))
                    {
                        m_failsafeDevicesWindow.UpdateDeviceStatus(hostname, FailsafeDeviceStatus.Recovering);
                    }
                }
            }
        }

        /// <summary>
        /// Formats the text through the SplashStatusText resource with the current step, the total
        /// and the message. For step 3 the arguments are 3, 6 and the failsafe text. Nothing is
        /// sent when no one has subscribed.
        /// </summary>
        private void SendProgressMessage(string message)
        {
            if (this.m_progressMessageEvent != null)
            {
                string messageText = string.Empty;
                if (!string.IsNullOrWhiteSpace(message))
                {
                    messageText = String.Format(CultureInfo.CurrentCulture, Properties.Resources.SplashStatusText, new object[]
                        {
                            m_currentInitializationStep,
                            NUMBER_OF_INITIALZATION_STEPS,
                            message,
                        });
                }

                this.m_progressMessageEvent(this, new Gui.ProgressMessageEventArgs(messageText));
            }
        }

        /// <summary>
        /// Runs once per back-end lifetime, guarded by m_bInitialized. It creates the queue and the
        /// event thread, wires the upload-manager events, initializes the manager, restores window
        /// geometry, starts the refresh timer, installs the default PSK and checks the selected
        /// identity. Passing mainwindowCreated as true starts the thread at once, because OnShown
        /// has already run by then.
        /// </summary>
        private void Initialize(bool createNewLogFile, bool mainwindowCreated)
        {
            if (!m_bInitialized)
            {
                m_currentInitializationStep++;
                SendProgressMessage(Properties.Resources.SplashStatusInitializingBackground);

                // A new queue replaces any earlier one, so a re-initialized back end starts with
                // no leftover events.
                m_eventQueue = new BlockingQueue<EventArgs>();
                m_eventHandlerThread = new Thread(new ThreadStart(ProcessEvents));
                m_eventHandlerThread.Name = "GUI event handler";
                if (mainwindowCreated)
                {
                    m_eventHandlerThread.Start();
                }

                // Don't register for the events until everything is initialized to some level
                m_tcDevices.SelectedIndexChanged += new EventHandler(OnTabpageSelectedIndexChanged);

                // upload manager notifications
                m_firmwareUploadManager.LogicalDeviceDiscovered += new EventHandler<LogicalDeviceDiscoveryEventArgs>(OnEventReceived);
                // Failsafe discoveries are queued like the rest. ProcessEvents later keeps only
                // those with the failsafe registration type.
                m_firmwareUploadManager.FailsafeDeviceDiscovered += new EventHandler<DiscoveredDeviceEventArgs>(OnEventReceived);
                // In normal mode the component events are never subscribed, so
                // OnComponentUploadProgress and OnComponentUploadStatus never run.
                if (m_bAdvancedMode)
                {
                    m_firmwareUploadManager.ComponentUploadProgress += new EventHandler<GUIComponentProgressEventArgs>(OnEventReceived);
                    m_firmwareUploadManager.ComponentUploadStatus += new EventHandler<GUIComponentStatusEventArgs>(OnEventReceived);
                }
                // Progress, status and connection events for logical devices all go through the
                // queue and reach their handlers on the event thread.
                m_firmwareUploadManager.LogicalDeviceUploadProgress += new EventHandler<GUILogicalDeviceProgressEventArgs>(OnEventReceived);
                m_firmwareUploadManager.LogicalDeviceUploadStatus += new EventHandler<GUILogicalDeviceStatusEventArgs>(OnEventReceived);
                m_firmwareUploadManager.LogicalDeviceConnectionStatus += new EventHandler<GUILogicalDeviceConnectionStatusEventArgs>(OnEventReceived);
                // This event and LogMessage skip the queue, so their handlers run on the manager's
                // own thread. OnUploadInProgress marshals itself to the UI thread with
                // BeginInvoke.
                m_firmwareUploadManager.UploadInProgress += new EventHandler<BooleanEventArgs>(OnUploadInProgress);
                m_firmwareUploadManager.LogMessage += new EventHandler<LogMessageEventArgs>(OnLogMessage);

                // Called after every handler is attached, so notifications raised during
                // initialization reach the queue. The createNewLogFile flag is passed through to
                // the manager.
                m_firmwareUploadManager.Initialize(m_userSettings, createNewLogFile);
                
                m_currentInitializationStep++;
                SendProgressMessage(Properties.Resources.SplashStatusInitializingUserSettings);

                // If the saved location doesn't show the window completely, don't set it.
                if (SizeAndLocationValid(m_userSettings.WindowLocation, m_userSettings.WindowSize))
                {
                    // Location only takes effect on first display when StartPosition is Manual.
                    // That is why the position mode is switched before the saved bounds are
                    // applied.
                    this.StartPosition = FormStartPosition.Manual;
                    this.Location = m_userSettings.WindowLocation;
                    this.Size = m_userSettings.WindowSize;
                }
                // The saved window state is applied even when the saved bounds were rejected, so a
                // maximized window comes back maximized.
                this.WindowState = m_userSettings.WindowState;

                // The handlers are attached after the saved geometry has been restored, so
                // restoring it does not write it straight back to the settings.
                this.SizeChanged += new EventHandler(OnWindowSizeLocationChanged);
                this.LocationChanged += new EventHandler(OnWindowSizeLocationChanged);

                // Both items appear only in advanced mode. Their click handlers are still wired by
                // the designer.
                m_tsmiShowAllcomponents.Visible = m_bAdvancedMode;
                availableUploadersToolStripMenuItem.Visible = m_bAdvancedMode;

                // Add a refresh timer
                m_refreshTimer = new System.Windows.Forms.Timer();
                // 1000 ms, so the selected tab is repainted at most once per second however many
                // events arrive.
                m_refreshTimer.Interval = 1000;
                m_refreshTimer.Tick += new EventHandler(OnRefreshTimerTick);
                m_refreshTimer.Start();
                
                // Create the default key if it is missing and hand it to the command handler
                byte[] factoryDefaultPsk = OcfHostInterface.Instance.GetPsk(m_defaultIdentityInternal);
                // When no PSK is stored for the internal default identity, the factory default PSK
                // is stored under it. A failure to store it is only logged, and the key is still
                // used below.
                if (factoryDefaultPsk == null)
                {
                    factoryDefaultPsk = OmneoHostInterface.GetFactoryDefaultPsk();
                    if (!OcfHostInterface.Instance.AddPsk(m_defaultIdentityInternal, factoryDefaultPsk))
                    {
                        OcfHostInterface.LogWarning("Failed to add default PSK to OcfHostInterface");
                    }
                }
                // The key is passed to the command handler in every case, whether it was found or
                // just created. A false return is only logged.
                if (!OcpCommandHandlerController.Instance.SetPskKey(factoryDefaultPsk))
                {
                    OcfHostInterface.LogWarning("OcpCommandHandlerController.Instance.SetPskKey returned false");
                }

                // Fall back to the default identity if the selected one is no longer available
                if (string.IsNullOrEmpty(m_userSettings.SelectedIdentityUI) || !m_userSettings.Identities.Contains(m_userSettings.SelectedIdentityUI))
                {
                    // An empty or removed selection falls back to the external default identity,
                    // which InitializeForm put into the identity list.
                    m_userSettings.SelectedIdentityUI = m_defaultIdentityExternal;
                }
                m_userSettings.Store();

                m_bInitialized = true;
            }
        }

        /// <summary>
        /// The checks are strict, so the window must lie wholly inside the virtual screen without
        /// touching its edges. On a 1920x1080 screen at (0,0), location (0,10) fails because X is
        /// not greater than 0. Location (10,10) with size 800x600 passes because 810 &lt; 1920 and
        /// 610 &lt; 1080.
        /// </summary>
        private static bool SizeAndLocationValid(Point location, Size size)
        {
            return (location.X > SystemInformation.VirtualScreen.Left &&                      // left
                    location.Y > SystemInformation.VirtualScreen.Top &&                       // top
                    (location.X + size.Width) < SystemInformation.VirtualScreen.Right &&      // right
                    (location.Y + size.Height) < SystemInformation.VirtualScreen.Bottom);     // bottom
        }

        // Called by Framework after Form is loaded
        private void OnFormLoad(object sender, EventArgs e)
        {
            // A 90-degree gradient runs from the lighter blue to the panel's own back colour. It
            // is sized to the panel's client rectangle at load time. Until this runs the brush is
            // null and the paint handler draws nothing.
            m_ixdalinBlueBrush = new LinearGradientBrush(
                panelIxdalinBlue.ClientRectangle,
                Color.FromArgb(98, 140, 178),
                Color.FromArgb(0, 59, 106),
                90.0f);

            // Sets the initial status text. With no tabs yet, it reads as zero discovered devices.
            ResetMenustrip();
        }
        #endregion

        #region Main Thread Event Callback
        /// <summary>
        /// The single subscriber for every queued manager event. It only enqueues, so the manager's
        /// thread is not held up by UI work. Events raised before Initialize creates the queue are
        /// dropped.
        /// </summary>
        private void OnEventReceived(object sender, EventArgs e)
        {
            if (m_eventQueue != null)
            {
                m_eventQueue.Enqueue(e);
            }
        }
        #endregion

        #region Event Processing Thread
        /// <summary>
        /// Blocks on Dequeue until an event arrives. An InvalidOperationException from Dequeue ends
        /// the loop. In this loop isHandled means "not yet dispatched": discovery arguments are
        /// always tested, and the later types are tested only while no handler has taken the event.
        /// </summary>
        private void ProcessEvents()
        {
            m_bEventHandlerRunning = true;
            while (m_bEventHandlerRunning)
            {
                EventArgs e = null;
                try
                {
                    e = m_eventQueue.Dequeue();
                }
                catch (InvalidOperationException)
                {
                    m_bEventHandlerRunning = false;
                }

                if (m_bEventHandlerRunning && e != null)
                {
                    try
                    {
                        bool isHandled = true;

                        PhysicalDeviceDiscoveryEventArgs ddomEventargs = e as PhysicalDeviceDiscoveryEventArgs;
                        if (ddomEventargs != null)
                        {
                            // Physical discovery goes straight to the failsafe updater, called on
                            // this background thread rather than on the UI thread.
                            m_failsafeUpdater.OnDeviceInformationReceived(this, ddomEventargs);
                            isHandled = false;
                        }
                        LogicalDeviceDiscoveryEventArgs ldomEventargs = e as LogicalDeviceDiscoveryEventArgs;
                        if (ldomEventargs != null)
                        {
                            // This handler and those below re-enter themselves through Invoke, so
                            // this thread waits until the UI thread has finished each one.
                            OnLogicalDeviceDiscovered(this, ldomEventargs);
                            isHandled = false;
                        }
                        if (isHandled)
                        {
                            GUIComponentProgressEventArgs componentProgressEventargs = e as GUIComponentProgressEventArgs;
                            if (componentProgressEventargs != null)
                            {
                                OnComponentUploadProgress(this, componentProgressEventargs);
                                isHandled = false;
                            }
                        }
                        if (isHandled)
                        {
                            GUIComponentStatusEventArgs componentStatusEventargs = e as GUIComponentStatusEventArgs;
                            if (componentStatusEventargs != null)
                            {
                                OnComponentUploadStatus(this, componentStatusEventargs);
                                isHandled = false;
                            }
                        }
                        if (isHandled)
                        {
                            GUILogicalDeviceProgressEventArgs logicalDeviceProgressEventargs = e as GUILogicalDeviceProgressEventArgs;
                            if (logicalDeviceProgressEventargs != null)
                            {
                                OnLogicalDeviceUploadProgress(this, logicalDeviceProgressEventargs);
                                isHandled = false;
                            }
                        }
                        if (isHandled)
                        {
                            GUILogicalDeviceStatusEventArgs logicalDeviceStatusEventargs = e as GUILogicalDeviceStatusEventArgs;
                            if (logicalDeviceStatusEventargs != null)
                            {
                                OnLogicalDeviceUploadStatus(this, logicalDeviceStatusEventargs);
                                isHandled = false;
                            }
                        }
                        if (isHandled)
                        {
                            GUILogicalDeviceConnectionStatusEventArgs logicalDeviceConnectionStatusEventargs = e as GUILogicalDeviceConnectionStatusEventArgs;
                            if (logicalDeviceConnectionStatusEventargs != null)
                            {
                                OnLogicalDeviceConnectionStatus(this, logicalDeviceConnectionStatusEventargs);
                                isHandled = false;
                            }
                        }
                        if (isHandled)
                        {
                            DiscoveredDeviceEventArgs discoveredDeviceEventargs = e as DiscoveredDeviceEventArgs;
                            // Only discoveries whose DNS-SD registration type is the failsafe
                            // service's type reach the failsafe window. Other
                            // DiscoveredDeviceEventArgs are dropped.
                            if ((discoveredDeviceEventargs != null) &&
                                ("_dante-safe._udp." == discoveredDeviceEventargs.RegistrationType))
                            {
                                OnFailsafeDeviceDiscovered(this, discoveredDeviceEventargs);
                                isHandled = false;
                            }
                        }
                    }
                    catch (InvalidOperationException ex)
                    {
                        // An InvalidOperationException from a handler is logged with its message,
                        // source and stack trace, and the loop goes on to the next event.
                        OcfHostInterface.LogError("Caught exception {0} {1} {2}", ex.Message, ex.Source,
                            ex.StackTrace);
                    }
                }
            }
        }
        #endregion

        #region Timer Events
        /// <summary>
        /// When nothing is flagged, it polls a snapshot of the controls and stops at the first one
        /// that reports RefreshRequired. Only the selected tab is invalidated, and the flag is
        /// cleared either way, so hidden tabs are not repainted on this tick.
        /// </summary>
        private void OnRefreshTimerTick(object sender, EventArgs e)
        {
            if (!m_bRefreshRequired)
            {
                // Only call update if the next invalidate is going to set bRefreshRequired
                List<DeviceUploadControl> deviceUploadControls = null;
                lock (m_locker)
                {
                    deviceUploadControls = new List<DeviceUploadControl>(m_modelDevices.Values);
                }
                foreach (DeviceUploadControl uploadControl in deviceUploadControls)
                {
                    if (uploadControl.RefreshRequired)
                    {
                        m_bRefreshRequired = true;
                        break;
                    }
                }
            }

            if (m_bRefreshRequired)
            {
                DeviceUploadControl selectedTabControl = SelectedUploadControl;
                if (selectedTabControl != null)
                {
                    selectedTabControl.InvalidateAllListViews();
                }
                m_bRefreshRequired = false;
            }
        }
        #endregion

        #region Form Events
        /// <summary>
        /// With devices still uploading, the close is cancelled after a warning; for example, 2
        /// uploading devices puts 2 into the DevicesUploading text. Otherwise the windows are
        /// hidden, the back end is torn down, the brush is disposed and the factory destroys the
        /// upload manager.
        /// </summary>
        private void OnFormClosing(object sender, FormClosingEventArgs e)
        {
            int uploadingDevices = 0;
            if (m_firmwareUploadManager != null)
            {
                // When the manager was never created, the count stays 0 and the close goes ahead.
                uploadingDevices = m_firmwareUploadManager.NumberOfDevicesUploading;
            }
            if (uploadingDevices > 0)
            {
                MessageBox.Show(
                    string.Format(CultureInfo.InvariantCulture, Properties.Resources.DevicesUploading, new object[] { uploadingDevices }),
                    Properties.Resources.ToolName,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning,
                    MessageBoxDefaultButton.Button1,
                    0);
                e.Cancel = true;
            }
            else
            {
                // Avoid lock if possible
                m_loggingWindow.Hide();
                m_failsafeDevicesWindow.Hide();
                this.Hide();

                // Cut off all communication here
                // DestroyHostInterface has to be done before the TCP and event threads die, because it
                // requires communication partners to be available
                Teardown(true, true);
                // Called after the main back-end teardown, following the ordering rule stated
                // above.
                m_loggingWindow.Teardown();

                m_ixdalinBlueBrush.Dispose();

                // The manager is handed back to the factory that created it, as the last step of
                // closing.
                m_firmwareUploadFactory.DestroyFirmwareUploadManager(m_firmwareUploadManager);
            }
        }

        /// <summary>
        /// A minimized window records nothing. A maximized window records only its state, so the
        /// saved location and size keep the normal bounds used when it is restored.
        /// </summary>
        private void OnWindowSizeLocationChanged(object sender, EventArgs e)
        {
            if (this.WindowState != FormWindowState.Minimized)
            {
                m_userSettings.WindowState = this.WindowState;
                if (this.WindowState != FormWindowState.Maximized)
                {
                    m_userSettings.WindowLocation = this.Location;
                    m_userSettings.WindowSize = this.Size;
                }
            }
        }

        #endregion

        #region Options
        /// <summary>
        /// The dialog is filled from the settings. On OK its values are copied back and stored, and
        /// the back end is rebuilt with Teardown(false, false) followed by Initialize(false, true).
        /// Initialize does nothing unless m_bInitialized is false when it is called. On cancel only
        /// the status text is reset.
        /// </summary>
        private void OnOptionsTSMIClicked(object sender, EventArgs e)
        {
            m_menuStripLabel.Text = Properties.Resources.ConfigurationInProgress;

            // A new dialog is created for each opening and disposed at the end of this method.
            m_optionsWindow = new OptionsWindow(m_defaultIdentityExternal, m_defaultIdentityInternal);
            m_optionsWindow.ImageFolder = m_userSettings.UserImageFolder;
            m_optionsWindow.IncludeImageSubDirs = m_userSettings.IncludeImageSubDirs;
            m_optionsWindow.MaxConcurrentUploads = m_userSettings.MaxConcurrentUploads;
            m_optionsWindow.UseSecureConnection = m_userSettings.UseSecureConnection;
            // The dialog gets a read-only view of the identity list, and the edited list is copied
            // back into a new List on OK.
            m_optionsWindow.Identities = new ReadOnlyCollection<string>(m_userSettings.Identities);
            m_optionsWindow.SelectedIdentity = m_userSettings.SelectedIdentity;

            if (DialogResult.OK == m_optionsWindow.ShowDialog())
            {
                this.Cursor = Cursors.WaitCursor;

                m_userSettings.UserImageFolder = m_optionsWindow.ImageFolder;
                m_userSettings.IncludeImageSubDirs = m_optionsWindow.IncludeImageSubDirs;
                m_userSettings.MaxConcurrentUploads = m_optionsWindow.MaxConcurrentUploads;
                m_userSettings.UseSecureConnection = m_optionsWindow.UseSecureConnection;
                m_userSettings.Identities = new List<string>(m_optionsWindow.Identities);
                m_userSettings.SelectedIdentityUI = m_optionsWindow.SelectedIdentity;

                m_userSettings.Store();

                Teardown(false, false);
                // Initialize is called with createNewLogFile false, so the manager keeps its log
                // file, and with mainwindowCreated true, so the new event thread starts at once.
                Initialize(false, true);

                this.Cursor = Cursors.Default;
            }
            else
            {
                // Scenario: Open Options, cancel - message must be reset
                ResetMenustrip();
            }

            m_optionsWindow.Dispose();
            m_optionsWindow = null;
        }
        #endregion

        #region Exit
        private void OnExitTSMIClicked(object sender, EventArgs e)
        {
            this.Close();
        }
        #endregion

        #region View Menu
        /// <summary>
        /// Toggles the check mark and applies it to every existing control. Controls created later
        /// read the same Checked value in OnLogicalDeviceDiscovered.
        /// </summary>
        private void OnShowAllComponentsTSMIClicked(object sender, EventArgs e)
        {
            m_tsmiShowAllcomponents.Checked = !m_tsmiShowAllcomponents.Checked;
            List<DeviceUploadControl> deviceUploadControls = null;
            lock (m_locker)
            {
                deviceUploadControls = new List<DeviceUploadControl>(m_modelDevices.Values);
            }
            foreach (DeviceUploadControl uploadControl in deviceUploadControls)
            {
                uploadControl.ShowAllComponents = m_tsmiShowAllcomponents.Checked;
            }
        }

        /// <summary>
        /// Lists the manager's supported components. Each entry is cast to OmneoComponent, and the
        /// text of that cast value is shown.
        /// </summary>
        private void OnAvailableUploadersTSMIClicked(object sender, EventArgs e)
        {
            List<string> componentTypes = new List<string>();

            foreach (OcpComponent componentType in m_firmwareUploadManager.SupportedComponents)
            {
                OmneoComponent omneoCompoent = (OmneoComponent)componentType;
                componentTypes.Add(omneoCompoent.ToString());
            }

            m_availableUploadersWindow = new AvailableUploadersWindow(new ReadOnlyCollection<string>(componentTypes));
            m_availableUploadersWindow.ShowDialog();
            m_availableUploadersWindow = null;
        }

        /// <summary>
        /// Passes the advanced-mode flag and the manager's full firmware list, with no model
        /// filter, to a modal dialog.
        /// </summary>
        private void OnAvailableFirmwareTSMIClicked(object sender, EventArgs e)
        {
            m_availableFirmwareWindow = new AvailableFirmwareWindow();
            m_availableFirmwareWindow.AdvancedMode = m_bAdvancedMode;
            m_availableFirmwareWindow.SetAvailableFirmware(m_firmwareUploadManager.GetAvailableFirmware());
            m_availableFirmwareWindow.ShowDialog();
            m_availableFirmwareWindow = null;
        }

        /// <summary>
        /// Shows the window created with the form. It may already hold devices added while it was
        /// hidden.
        /// </summary>
        private void OnFailSafeDevicesTSMIClicked(object sender, EventArgs e)
        {
            m_failsafeDevicesWindow.Show();
        }

        private void OnLoggingTSMIClicked(object sender, EventArgs e)
        {
            m_loggingWindow.Show();
        }

        /// <summary>
        /// The dialog edits only columns 1 to 7. For example, m_columnsVisible[1..7] is copied into
        /// tempColumns[0..6].
        /// </summary>
        private void OnSelectColumnsTSMIClicked(object sender, EventArgs e)
        {
            SelectColumnsWindow selectColumnsWindow = new SelectColumnsWindow();

            // Ignore first column, it is always visible
            bool[] tempColumns = new bool[7];
            Array.Copy(m_columnsVisible, 1, tempColumns, 0, 7);
            selectColumnsWindow.VisibleColumns = tempColumns;
            
            if (DialogResult.OK == selectColumnsWindow.ShowDialog())
            {
                // Ignore first column, it is always visible
                bool[] visibleColumns = new bool[12];
                // Starts from a full copy of all 12 flags and then overlays the dialog's seven
                // values at index 1. Columns 0 and 8 to 11 keep their forced values.
                Array.Copy(m_columnsVisible, visibleColumns, 12);
                Array.Copy(selectColumnsWindow.VisibleColumns, 0, visibleColumns, 1, 7);
                
                List<DeviceUploadControl> deviceUploadControls = null;
                lock (m_locker)
                {
                    deviceUploadControls = new List<DeviceUploadControl>(m_modelDevices.Values);
                }
                foreach (DeviceUploadControl uploadControl in deviceUploadControls)
                {
                    // Every control gets the new flags together with the current widths.
                    uploadControl.SetColumnsVisible(visibleColumns, m_columnWidths);
                }
                
                m_columnsVisible = visibleColumns;
                // The new flags are saved and stored only when the dialog returns OK.
                m_userSettings.ColumnsVisible = m_columnsVisible;
                m_userSettings.Store();
            }

            selectColumnsWindow.Dispose();
        }
        #endregion

        #region Help Menu
        private void OnHelpTSMIClicked(object sender, EventArgs e)
        {
            // Opens the help file set on the help provider in the designer resources.
            Help.ShowHelp(this, helpProvider1.HelpNamespace);
        }
        
        private void OnAboutTSMIClicked(object sender, EventArgs e)
        {
            m_aboutBox.ShowDialog();
        }
        #endregion

        #region Upload Control
        /// <summary>
        /// Sorting on one tab resets the sort direction on every other tab. The sender is compared
        /// by reference, so only the clicked control keeps its order.
        /// </summary>
        private void OnDevUploadControlColumnHeaderClicked(object sender, ColumnClickEventArgs e)
        {
            // Reset all other sorting directions
            List<DeviceUploadControl> deviceUploadControls = null;
            lock (m_locker)
            {
                deviceUploadControls = new List<DeviceUploadControl>(m_modelDevices.Values);
            }
            foreach (DeviceUploadControl uploadControl in deviceUploadControls)
            {
                if (sender != uploadControl)
                {
                    uploadControl.ChangeColumnSorting();
                }
            }
        }

        /// <summary>
        /// Applies the new width to every control, including the sender. The width is saved under
        /// the same column index and stored at once on every resize event.
        /// </summary>
        private void OnColumnSizeChanged(object sender, FirmwareColumnSizeChangedEventArgs e)
        {
            // Update all other columns
            List<DeviceUploadControl> deviceUploadControls = null;
            lock (m_locker)
            {
                deviceUploadControls = new List<DeviceUploadControl>(m_modelDevices.Values);
            }
            foreach (DeviceUploadControl uploadControl in deviceUploadControls)
            {
                uploadControl.SetColumnWidth(e.ColumnIndex, e.Size);
            }

            // Save the width
            m_columnWidths[e.ColumnIndex] = e.Size;
            m_userSettings.ColumnWidths = m_columnWidths;
            m_userSettings.Store();
        }

        /// <summary>
        /// The upload button is enabled only when the selected tab's control reports that its
        /// current selection can be uploaded. Any other case disables it.
        /// </summary>
        private void OnDeviceUploadControlSelectedIndexChanged(object sender, EventArgs e)
        {
            bool bResult = false;
            DeviceUploadControl uploadControl = null;
            lock (m_locker)
            {
                uploadControl = m_tcDevices.SelectedTab.Tag as DeviceUploadControl;
            }
            // Enable the button if the selection is valid
            if ((uploadControl != null) && uploadControl.AreSelectedItemsUploadable)
            {
                bResult = true;
            }

            m_btnUpload.Enabled = bResult;
        }
        #endregion

        // Global upload button clicked
        private void OnUploadButtonClicked(object sender, EventArgs e)
        {
            DeviceUploadControl uploadControl = SelectedUploadControl;

            // Only firmware matching the selected tab's model name is offered.
            m_selectFirmwareWindow = new SelectFirmwareWindow(m_firmwareUploadManager.GetAvailableFirmware(SelectedModelName));

            if (DialogResult.OK == m_selectFirmwareWindow.ShowDialog())
            {
                string imagePath = m_selectFirmwareWindow.SelectedFirmware;
                OcfHostInterface.LogInfo("Selected firmware is {0}", imagePath);

                // The device selection is read after the dialog closes and is scheduled together
                // with the chosen image path.
                ReadOnlyCollection<ulong> selectedDevices = uploadControl.SelectedDevices;

                OcfHostInterface.LogInfo("Selected {0} hosts", selectedDevices.Count);

                m_firmwareUploadManager.ScheduleUpload(selectedDevices, imagePath);
            }

            // The selection is cleared whether the dialog returned OK or not.
            uploadControl.UnselectAll();
            m_selectFirmwareWindow.Dispose();
            m_selectFirmwareWindow = null;
        }

        // Apply selection depending on the tabpage selection
        private void OnTabpageSelectedIndexChanged(object sender, EventArgs e)
        {
            // Leaves no selection on the newly shown tab, so the upload button stays disabled
            // until the user selects devices there. The status text is updated to the new tab's
            // count.
            SelectedUploadControl.UnselectAll();
            m_btnUpload.Enabled = false;
            ResetMenustrip();
        }

        #region FirmwareUploadManager Notification Events forwarded to main thread

        #region DISCOVER_DATAMODEL notification
        /// <summary>
        /// Adding a failsafe device lists it as Idle and brings the failsafe window forward. A
        /// removal takes the host name out of the window.
        /// </summary>
        private void OnFailsafeDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
        {
            // Invoke the callback when not on main thread
            if (this.InvokeRequired)
            {
                this.Invoke((MethodInvoker)(() => { OnFailsafeDeviceDiscovered(sender, e); }));
                return;
            }

            if (e.Added)
            {
                if (m_failsafeDevicesWindow != null)
                {
                    OcfHostInterface.LogInfo("OnFailsafeDeviceDiscovered: HostName: {0} HostIpAddress: {1}",
                        e.HostName, e.HostIpAddress);
                    m_failsafeDevicesWindow.AddDevice(e.HostName, FailsafeDeviceStatus.Idle);
                    m_failsafeDevicesWindow.Show();
                }
            }
            else
            {
                m_failsafeDevicesWindow.RemoveDevice(e.HostName);
            }
        }

        // not UI thread
        private void OnLogicalDeviceDiscovered(object sender, LogicalDeviceDiscoveryEventArgs e)
        {
            // Invoke the callback when not on main thread
            if (this.InvokeRequired)
            {
                // From here on the handler runs on the UI thread, so it can create tabs and
                // controls. It holds m_locker while changing the dictionaries.
                this.Invoke((MethodInvoker)(() => { OnLogicalDeviceDiscovered(sender, e); }));
                return;
            }

            lock (m_locker)
            {
                // Events with Added false change no dictionary. They still reach the status-text
                // update and refresh flag below.
                if (e.Added)
                {
                    // Filter for device name, if given and leading modelId not in the lists of device names
                    bool bAllowedByName = true;
                    // The name checked is that of the physical device whose model id equals the
                    // leading model id. With names ["A"], leading model 5 and physical devices
                    // {model 5 "A", model 7 "B"}, the device is accepted. When no physical device
                    // matches, the name stays null and the device is rejected.
                    if (m_deviceNames != null)
                    {
                        string deviceName = null;
                        foreach (PhysicalDevice physicalDevice in e.DiscoveredDevice.PhysicalDevices.Values)
                        {
                            if (physicalDevice.ModelId == e.DiscoveredDevice.LeadingModelId)
                            {
                                deviceName = physicalDevice.DeviceName;
                                break;
                            }
                        }
                        bAllowedByName = m_deviceNames.Contains(deviceName);
                    }

                    if (bAllowedByName)
                    {
                        // Filter for device modelId, if given and leading modelId not in the list of modelIds
                        if ((m_modelIds == null) || (m_modelIds.Contains(e.DiscoveredDevice.LeadingModelId)))
                        {
                            TabPage tabDev;
                            // The first device of a model creates its tab and control, gives the
                            // control the shared column settings and the current
                            // show-all-components state, and wires the three control events.
                            if (!m_modelTabs.TryGetValue(e.DiscoveredDevice.ModelName, out tabDev))
                            {
                                DeviceUploadControl devControl = new DeviceUploadControl(m_firmwareUploadManager.SupportedOmneoComponents,
                                m_columnWidths, m_columnsVisible, m_tsmiShowAllcomponents.Checked, m_bAdvancedMode);
                                devControl.SelectedIndexChanged += new EventHandler(OnDeviceUploadControlSelectedIndexChanged);
                                devControl.ColumnSizeChanged += new EventHandler<FirmwareColumnSizeChangedEventArgs>(OnColumnSizeChanged);
                                devControl.ColumnHeaderClicked += new EventHandler<ColumnClickEventArgs>(OnDevUploadControlColumnHeaderClicked);

                                tabDev = new TabPage(e.DiscoveredDevice.ModelName);
                                tabDev.Tag = devControl;

                                // Fill parent
                                devControl.Dock = DockStyle.Fill;
                                tabDev.Controls.Add(devControl);

                                // keep reference
                                m_modelTabs.Add(e.DiscoveredDevice.ModelName, tabDev);
                                // The tab and its control go into both dictionaries under the same
                                // model name, so the two stay in step.
                                m_tcDevices.TabPages.Add(tabDev);
                                m_modelDevices.Add(e.DiscoveredDevice.ModelName, devControl);
                            }

                            // Every accepted event, from a new or a known model, updates the
                            // device row in its model's control.
                            m_modelDevices[e.DiscoveredDevice.ModelName].SetDevice(e);

                            // Map logical deviceIds to controls to allow for efficient lookup
                            if (!m_logicalDevices.ContainsKey(e.DiscoveredDevice.LogicalDeviceId))
                            {
                                m_logicalDevices.Add(e.DiscoveredDevice.LogicalDeviceId, m_modelDevices[e.DiscoveredDevice.ModelName]);
                            }

                            // Map physicalDeviceIds to controls to allow for efficient lookup
                            foreach (ulong physicalDeviceId in e.DiscoveredDevice.PhysicalDevices.Keys)
                            {
                                if (!m_physicalDevices.ContainsKey(physicalDeviceId))
                                {
                                    // Each physical id keeps the control it was first mapped to,
                                    // as in the logical map above.
                                    m_physicalDevices.Add(physicalDeviceId, m_modelDevices[e.DiscoveredDevice.ModelName]);
                                }
                            }
                        }
                    }
                }
            }

            // Force update of discovered devices label
            ResetMenustrip();
            // Flags a repaint for the next timer tick instead of invalidating now.
            m_bRefreshRequired = true;
        }
        #endregion

        #region LOGICALDEVICE_CONNECTION_STATUS notification
        /// <summary>
        /// Looks up the control for each logical id in the event and calls each distinct control
        /// once with the whole event. For example, ids 1 and 2 on one model plus an unknown id 3
        /// give a single call.
        /// </summary>
        private void OnLogicalDeviceConnectionStatus(object sender, GUILogicalDeviceConnectionStatusEventArgs e)
        {
            // Invoke the callback when not on main thread
            if (this.InvokeRequired)
            {
                this.Invoke((MethodInvoker)(() => { OnLogicalDeviceConnectionStatus(sender, e); }));
                return;
            }

            List<DeviceUploadControl> updates = new List<DeviceUploadControl>();
            lock (m_locker)
            {
                foreach (ulong deviceId in e.Status.Keys)
                {
                    if (m_logicalDevices.ContainsKey(deviceId))
                    {
                        if (!updates.Contains(m_logicalDevices[deviceId]))
                        {
                            updates.Add(m_logicalDevices[deviceId]);
                        }
                    }
                }
            }
            foreach (DeviceUploadControl uploadControl in updates)
            {
                if (uploadControl != null)
                {
                    uploadControl.OnLogicalConnectionStatus(e);
                }
            }
            // Let's not bug the user with it
            m_bRefreshRequired = true;
        }
        #endregion

        #region LOGICALDEVICE_STATUS notification

        /// <summary>
        /// Routes a logical status event the same way as the connection-status handler, through the
        /// logical-device map, calling each distinct control once.
        /// </summary>
        private void OnLogicalDeviceUploadStatus(object sender, GUILogicalDeviceStatusEventArgs e)
        {
            // Invoke the callback when not on main thread
            if (this.InvokeRequired)
            {
                this.Invoke((MethodInvoker)(() => { OnLogicalDeviceUploadStatus(sender, e); }));
                return;
            }

            List<DeviceUploadControl> updates = new List<DeviceUploadControl>();
            lock (m_locker)
            {
                foreach (ulong deviceId in e.Status.Keys)
                {
                    if (m_logicalDevices.ContainsKey(deviceId))
                    {
                        if (!updates.Contains(m_logicalDevices[deviceId]))
                        {
                            updates.Add(m_logicalDevices[deviceId]);
                        }
                    }
                }
            }

            foreach (DeviceUploadControl uploadControl in updates)
            {
                if (uploadControl != null)
                {
                    uploadControl.OnLogicalDeviceStatus(e);
                }
            }
            // Status updates are not very important
            m_bRefreshRequired = true;
        }
        #endregion

        #region LOGICALDEVICE_PROGRESS notification

        /// <summary>
        /// Routes a logical progress event through the logical-device map, using the ids in
        /// Progress rather than in Status.
        /// </summary>
        private void OnLogicalDeviceUploadProgress(object sender, GUILogicalDeviceProgressEventArgs e)
        {
            // Invoke the callback when not on main thread
            if (this.InvokeRequired)
            {
                this.Invoke((MethodInvoker)(() => { OnLogicalDeviceUploadProgress(sender, e); }));
                return;
            }

            List<DeviceUploadControl> updates = new List<DeviceUploadControl>();
            lock (m_locker)
            {
                foreach (ulong deviceId in e.Progress.Keys)
                {
                    if (m_logicalDevices.ContainsKey(deviceId))
                    {
                        if (!updates.Contains(m_logicalDevices[deviceId]))
                        {
                            updates.Add(m_logicalDevices[deviceId]);
                        }
                    }
                }
            }

            foreach (DeviceUploadControl uploadControl in updates)
            {
                if (uploadControl != null)
                {
                    uploadControl.OnLogicalDeviceProgress(e);
                }
            }
            // Progress updates are not very important
            m_bRefreshRequired = true;
        }
        #endregion

        #region COMPONENT_STATUS notification
        /// <summary>
        /// Uses the physical-device map because component status is keyed by physical device id.
        /// Ids not in the map are skipped.
        /// </summary>
        private void OnComponentUploadStatus(object sender, GUIComponentStatusEventArgs e)
        {
            // Invoke the callback when not on main thread
            if (this.InvokeRequired)
            {
                this.Invoke((MethodInvoker)(() => { OnComponentUploadStatus(sender, e); }));
                return;
            }

            List<DeviceUploadControl> updates = new List<DeviceUploadControl>();
            lock (m_locker)
            {
                foreach (ulong deviceId in e.Status.Keys)
                {
                    if (m_physicalDevices.ContainsKey(deviceId))
                    {
                        if (!updates.Contains(m_physicalDevices[deviceId]))
                        {
                            updates.Add(m_physicalDevices[deviceId]);
                        }
                    }
                }
            }

            foreach (DeviceUploadControl uploadControl in updates)
            {
                if (uploadControl != null)
                {
                    uploadControl.OnUploadComponentStatus(e);
                }
            }
            // Status updates are not very important
            m_bRefreshRequired = true;
        }
        #endregion

        #region COMPONENT_PROGRESS notification
        /// <summary>
        /// Routes component progress through the physical-device map, using the ids in Progress.
        /// </summary>
        private void OnComponentUploadProgress(object sender, GUIComponentProgressEventArgs e)
        {
            // Invoke the callback when not on main thread
            if (this.InvokeRequired)
            {
                this.Invoke((MethodInvoker)(() => { OnComponentUploadProgress(sender, e); }));
                return;
            }

            List<DeviceUploadControl> updates = new List<DeviceUploadControl>();
            lock (m_locker)
            {
                foreach (ulong deviceId in e.Progress.Keys)
                {
                    if (m_physicalDevices.ContainsKey(deviceId))
                    {
                        if (!updates.Contains(m_physicalDevices[deviceId]))
                        {
                            updates.Add(m_physicalDevices[deviceId]);
                        }
                    }
                }
            }

            foreach (DeviceUploadControl uploadControl in updates)
            {
                if (uploadControl != null)
                {
                    uploadControl.OnUploadComponentProgress(e);
                }
            }
            // Progress updates are not very important
            m_bRefreshRequired = true;
        }
        #endregion

        #region UPLOAD_IN_PROGRESS notification
        private void OnUploadInProgress(object sender, BooleanEventArgs e)
        {
            // Invoke the callback when not on main thread
            if (this.InvokeRequired)
            {
                // Uses BeginInvoke, so the manager's thread continues without waiting for the menu
                // update.
                this.BeginInvoke((MethodInvoker)(() =>
                                                 {
                                                     OnUploadInProgress(sender, e);
                                                 }));
                return;
            }

            // Options and Exit stay disabled while uploads run. Closing the window another way is
            // checked separately by OnFormClosing through the uploading-device count.
            optionsToolStripMenuItem.Enabled = !e.IsSet;
            exitToolStripMenuItem.Enabled = !e.IsSet;
        }
        #endregion
        #endregion // of FirmwareUploadManager Notification Events

        private void OnPanelIxdalinBluePaint(object sender, PaintEventArgs e)
        {
            if (m_ixdalinBlueBrush != null)
            {
                // Paints the panel background with the gradient. Nothing is drawn until OnFormLoad
                // creates the brush.
                e.Graphics.FillRectangle(m_ixdalinBlueBrush, panelIxdalinBlue.ClientRectangle);
            }
        }

        private void OnLogMessage(object sender, LogMessageEventArgs e)
        {
            // Only Information and Debug messages reach the logging window, and every other level
            // is ignored. The handler runs on the thread that raised LogMessage.
            if((e.LogLevel == LogLevel.Information || e.LogLevel == LogLevel.Debug) &&
                m_loggingWindow != null)
            {
                m_loggingWindow.LogMessage(e.Message);
            }
        }
        
        /// <summary>
        /// Under the lock, it detaches this form's handlers from each control, disposes the
        /// controls, empties all three id maps, and removes the tabs and their dictionary.
        /// </summary>
        private void CloseUploadControls()
        {
            lock (m_locker)
            {
                foreach (DeviceUploadControl deviceUploadControl in m_modelDevices.Values)
                {
                    deviceUploadControl.SelectedIndexChanged -= new EventHandler(OnDeviceUploadControlSelectedIndexChanged);
                    deviceUploadControl.ColumnSizeChanged -= new EventHandler<FirmwareColumnSizeChangedEventArgs>(OnColumnSizeChanged);
                    deviceUploadControl.ColumnHeaderClicked -= new EventHandler<ColumnClickEventArgs>(OnDevUploadControlColumnHeaderClicked);
                    deviceUploadControl.Dispose();
                }
                m_modelDevices.Clear();
                m_logicalDevices.Clear();
                m_physicalDevices.Clear();

                // Open tabpages are disposed with the user control; only need to clear the collection
                m_tcDevices.TabPages.Clear();
                m_modelTabs.Clear();
            }
        }

        /// <summary>
        /// Moves itself to the UI thread with BeginInvoke when needed. It sums the device counts of
        /// all controls and formats the selected tab's text, its count and the total. For example,
        /// tabs with 3 and 2 devices, with the second selected, give the arguments (name, 2, 5).
        /// </summary>
        private void ResetMenustrip()
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke((MethodInvoker)(() =>
                                                 {
                                                     ResetMenustrip();
                                                 }));
                return;
            }

            int totalDevices = 0;
            foreach (DeviceUploadControl uploadControl in m_modelDevices.Values)
            {
                totalDevices += uploadControl.Devices;
            }

            if (m_tcDevices.SelectedTab != null)
            {
                m_menuStripLabel.Text = string.Format(CultureInfo.InvariantCulture,
                    Properties.Resources.DiscoveredDevices,
                    m_tcDevices.SelectedTab.Text, SelectedUploadControl.Devices, totalDevices);
            }
            else
            {
                m_menuStripLabel.Text = Properties.Resources.DiscoveredZeroDevices;
            }
        }

        [SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.UnmanagedCode)]
        protected override Boolean ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Select all hosts
            if (keyData == (Keys.Control | Keys.A) && SelectedUploadControl != null)
            {
                SelectedUploadControl.SelectAll();
            }

            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>
        /// Starts the event thread that Initialize created during start-up. The IsAlive check keeps
        /// it from being started a second time.
        /// </summary>
        protected override void OnShown(EventArgs e)
        {
            // Don't start the thread until the main form is actually loaded otherwise
            // the UI thread is sometimes the event thread.
            if (!m_eventHandlerThread.IsAlive)
            {
                m_eventHandlerThread.Start();
            }

            base.OnShown(e);
        }
        /// <summary>
        /// A disposing call tears down the back end with both flags set before the designer
        /// components and the base form are disposed.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                Teardown(true, true);
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
    }
}
