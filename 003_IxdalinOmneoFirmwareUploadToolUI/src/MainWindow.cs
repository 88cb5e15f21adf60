namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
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
    using System.Threading;
    using System.Windows.Forms;

    using Ixdalin.CAP.OCP;
    using Ixdalin.CAP.OCP.Data;
    using Ixdalin.Omneo.DataTypes;
    using Ixdalin.Omneo.FirmwareUploadTool.UI.Controls;
    using Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs;
    using Ixdalin.Omneo.FirmwareUploadTool.UI.Properties;
    using Ixdalin.Omneo.FirmwareUploadTool.Upload;
    using Ixdalin.Omneo.Gui;
    using Ixdalin.Omneo.Helpers;
    using Ixdalin.Omneo.Helpers.Tftp;
    using Ixdalin.Omneo.HostInterface.Interfaces;
    using Ixdalin.Omneo.Interfaces;
    using Ixdalin.Windows.Native;

    using Oca.HostInterface.Interfaces;

    using LogLevel = Oca.HostInterface.Interfaces.LogLevel;
    using Timer = System.Windows.Forms.Timer;

    /// <summary>
    /// Implementation of the main GUI.
    /// </summary>
    public partial class Mainwindow : SplashScreenBaseMainForm
    {
        /// <summary>
        /// Total for the "step x of y" splash text. InitializeForm counts steps 1 to 4 and
        /// Initialize adds two more, so a full successful start reaches 6. A failing start stops at
        /// a lower step.
        /// </summary>
        private const uint NUMBER_OF_INITIALZATION_STEPS = 6;
        private uint m_currentInitializationStep;

        /// <summary>
        /// The width of the different columns of the observable component lists.
        /// </summary>
        private int[] m_columnWidths;
        /// <summary>
        /// The visibility of the different columns of the observable component lists.
        /// </summary>
        private bool[] m_columnsVisible;
        /// <summary>
        /// Wether or not the advanced version of the GUI is used.
        /// </summary>
        private bool m_useAdvancedMode;
        /// <summary>
        /// The brush wich is used to paint the GUI background.
        /// </summary>
        private LinearGradientBrush m_ixdalinBlueBrush;
        /// <summary>
        /// The refresh GUI flag.
        /// </summary>
        private bool m_bRefreshRequired;
        /// <summary>
        /// The refresh timer. Used to refresh the GUI during upload.
        /// </summary>
        private Timer m_refreshTimer;
        /// <summary>
        /// The event handler thread.
        /// </summary>
        private Thread m_eventHandlerThread;
        /// <summary>
        /// The event handler running flag.
        /// </summary>
        private bool m_bEventHandlerRunning;
        /// <summary>
        /// The event queue.
        /// </summary>
        private BlockingQueue<EventArgs> m_eventQueue;
        /// <summary>
        /// The current user settings.
        /// </summary>
        private IFirmwareUploadToolGuiSettings m_userSettings;
        /// <summary>
        /// The GUI initialized flag.
        /// </summary>
        private bool m_bInitialized;
        /// <summary>
        /// The firmware upload factory.
        /// </summary>
        private IFirmwareUploadFactory m_firmwareUploadFactory;
        /// <summary>
        /// The firmware upload manager.
        /// </summary>
        private IFirmwareUploadManager m_firmwareUploadManager;
        /// <summary>
        /// The default external identity.
        /// </summary>
        private string m_defaultIdentityExternal;
        /// <summary>
        /// The default internal identity
        /// </summary>
        private string m_defaultIdentityInternal;
        /// <summary>
        /// An optional filter on which devices to initially show.
        /// </summary>
        private List<string> m_deviceNames;
        /// <summary>
        /// An optional filter on which models to initally show.
        /// </summary>
        private List<ulong> m_modelIds;
        /// <summary>
        /// The failsafe updater. This is used for failsafe firmware uploads.
        /// </summary>
        private IFailsafeUpdater m_failsafeUpdater;
        /// <summary>
        /// The about box.
        /// </summary>
        private AboutBox m_aboutBox;
        /// <summary>
        /// The Available firmware window.
        /// </summary>
        private AvailableFirmwareWindow m_availableFirmwareWindow;
        /// <summary>
        /// The Available uploaders window.
        /// </summary>
        private AvailableUploadersWindow m_availableUploadersWindow;
        /// <summary>
        /// The options window.
        /// </summary>
        private OptionsWindow m_optionsWindow;
        /// <summary>
        /// The firmware selection window.
        /// </summary>
        private SelectFirmwareWindow m_selectFirmwareWindow;
        /// <summary>
        /// A map between a model name and the tab which holds device upload controls for this model.
        /// </summary>
        private Dictionary<string, TabPage> m_modelTabs = new Dictionary<string, TabPage>();
        /// <summary>
        /// A map between a model name and a device upload control.
        /// </summary>
        private Dictionary<string, DeviceUploadControl> m_modelDevices = new Dictionary<string, DeviceUploadControl>();
        /// <summary>
        /// A map between a unique logical device id and a device upload control.
        /// </summary>
        private Dictionary<ulong, DeviceUploadControl> m_logicalDevices = new Dictionary<ulong, DeviceUploadControl>();
        /// <summary>
        /// A map between a unique physical device id and a device upload control.
        /// </summary>
        private Dictionary<ulong, DeviceUploadControl> m_physicalDevices = new Dictionary<ulong, DeviceUploadControl>();
        /// <summary>
        /// The thread locker.
        /// </summary>
        private object m_locker = new object();
        /// <summary>
        /// The debug logging window.
        /// </summary>
        private LoggingWindow m_loggingWindow = new LoggingWindow();
        /// <summary>
        /// The failsafe devices window.
        /// </summary>
        private FailsafeDevicesWindow m_failsafeDevicesWindow = new FailsafeDevicesWindow();

        /// <summary>
        /// Gets the selected upload control.
        /// </summary>
        /// <value>
        /// The selected upload control.
        /// </value>
        private DeviceUploadControl SelectedUploadControl
        {
            get
            {
                var selectedUploadControl = (DeviceUploadControl)null;
                var tabPage = this.m_tcDevices.SelectedTab;
                if (tabPage != null)
                {
                    selectedUploadControl = tabPage.Tag as DeviceUploadControl;
                }

                return selectedUploadControl;
            }
        }

        /// <summary>
        /// Gets the name of the selected model.
        /// </summary>
        private string SelectedModelName
        {
            get
            {
                var tabPage = this.m_tcDevices.SelectedTab;
                if (tabPage != null)
                {
                    foreach (var mapping in this.m_modelTabs)
                    {
                        if (tabPage == mapping.Value)
                        {
                            return mapping.Key;
                        }
                    }
                }

                return string.Empty;
            }
        }

        /// <summary>
        /// Raised when initialization proceeds to the next step.
        /// </summary>
        public override event EventHandler<ProgressMessageEventArgs> ProgressMessageEvent;

        /// <summary>
        /// Prevents a default instance of the <see cref="Mainwindow"/> class from being created.
        /// No-argument constructor. It seems that a Form needs a no-arg constructor.
        /// Windows Forms Designer requires it.
        /// <see href="http://msdn.microsoft.com/en-us/library/ms172536.aspx"/>
        /// </summary>
        private Mainwindow()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Mainwindow"/> class.
        /// </summary>
        /// <param name="userSettings">The user settings.</param>
        /// <param name="firmwareUploadFactory">The firmware upload factory.</param>
        /// <param name="toolName">Name of the tool.</param>
        /// <param name="assemblyInfo">The assembly information.</param>
        /// <param name="defaultIdentityExternal">The default external identity.</param>
        /// <param name="defaultIdentityInternal">The default internal identity</param>
        /// <param name="useAdvancedMode">True to use the advanced mode.</param>
        /// <param name="identity">If not empty, the identity to use in secure mode is overwritten with this value.</param>
        /// <param name="deviceNames">An optional list with device names which are used to filter all displayed devices.</param>
        /// <param name="modelIds">An optional list with model ids which are used to filter all displayed devices.</param>
        public Mainwindow(
            IFirmwareUploadToolGuiSettings userSettings,
            IFirmwareUploadFactory firmwareUploadFactory,
            string toolName,
            Assembly assemblyInfo,
            string defaultIdentityExternal,
            string defaultIdentityInternal,
            bool useAdvancedMode,
            string identity,
            string[] deviceNames,
            ulong[] modelIds)
        {
            this.m_defaultIdentityExternal = defaultIdentityExternal;
            this.m_defaultIdentityInternal = defaultIdentityInternal;
            this.m_bInitialized = false;
            this.m_userSettings = userSettings;
            this.m_firmwareUploadFactory = firmwareUploadFactory;
            this.m_aboutBox = new AboutBox(toolName, assemblyInfo);
            this.m_useAdvancedMode = useAdvancedMode;

            //If identity is not empty and exists in setting, set identity and forse secure mode
            //If identity not in settings, don't use
            //if identity empty, leave settings as they are
            if (!string.IsNullOrEmpty(identity))
            {
                if (this.m_userSettings.Identities.Contains(identity))
                {
                    this.m_userSettings.SelectedIdentityUI = identity;
                    this.m_userSettings.UseSecureConnection = true;
                }
                else
                {
                    this.m_userSettings.UseSecureConnection = false;
                }
            }

            if ((deviceNames != null) && (deviceNames.Length > 0))
            {
                this.m_deviceNames = new List<string>(deviceNames);
            }

            if ((modelIds != null) && (modelIds.Length > 0))
            {
                this.m_modelIds = new List<ulong>(modelIds);
            }

            this.m_userSettings.Store();
        }

        /// <summary>
        /// Initializes the form.
        /// </summary>
        /// <returns>True on success, otherwise false.</returns>
        public override bool InitializeForm()
        {
            this.m_currentInitializationStep = 1;
            this.SendProgressMessage(Resources.SplashStatusInitializingWindows);

            this.InitializeComponent();

            this.m_btnUpload.Enabled = false;

            // A smaller Ixdalin logo is needed since this project specific only logo.bmp (565x565)
            // and this logo is not really fitting the application.
            this.m_pbIxdalinLogo.Image = Resources.LogoSmall;
            //Set ToolIcon
            this.Icon = Resources.UploadToolIcon;

            // Need to call Show and Close of the windows before the window is ready for showing.
            // If these calls aren't done the first logging window can't be shown and closed.
            this.m_loggingWindow.Show();
            this.m_loggingWindow.Hide();
            this.m_failsafeDevicesWindow.Show();
            this.m_failsafeDevicesWindow.Hide();

            this.m_columnWidths = this.m_userSettings.ColumnWidths;
            this.m_columnsVisible = this.m_userSettings.ColumnsVisible;

            // Settings holding fewer than 12 widths are replaced as a whole, widths and visibility
            // together, so the two arrays always cover all 12 columns that the indices below
            // assume. A longer array is kept as it is.
            if (this.m_columnWidths.Length < 12)
            {
                this.m_columnWidths = new[] { 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100 };
                this.m_columnsVisible = new[] { true, false, false, false, false, false, false, false, false, true, true, true };
            }

            // Columns 0, 9, 10 and 11 are forced visible on every start, whatever was stored.
            // Column 8 shows only in advanced mode.
            this.m_columnsVisible[Constants.LVNameIndex] = true;
            this.m_columnsVisible[Constants.LVComponentIndex] = this.m_useAdvancedMode;
            this.m_columnsVisible[Constants.LVVersionIndex] = true;
            this.m_columnsVisible[Constants.LVStatusIndex] = true;
            this.m_columnsVisible[Constants.LVProgressIndex] = true;

            if (!this.m_userSettings.Identities.Contains(this.m_defaultIdentityExternal))
            {
                this.m_userSettings.Identities.Insert(0, this.m_defaultIdentityExternal);
            }

            // Step 2: Search For Network Interface
            this.m_currentInitializationStep++;
            this.SendProgressMessage(Resources.SplashStatusInitializingNIC);

            string failSafeNicName = string.Empty;
            string regionalSetting = string.Empty;
            UnicastIPAddressInformationCollection unicastIpAddressCollection = null;
            int nicIndex = this.m_firmwareUploadFactory.GetNetworkInterfaceIndex(this.m_userSettings, out failSafeNicName, out regionalSetting, out unicastIpAddressCollection);

            bool initSuccessfull = true;
            // The factory returns 0 when no suitable network interface was found. Every branch
            // that cannot go on notifies the user and sets initSuccessfull to false, so Initialize
            // never runs without an upload manager.
            if (nicIndex != 0)  // 0 indicates that there is no correct NIC.
            {
                // Prepare for failsafe mode.
                this.m_userSettings.NetworkInterfaceIndex = nicIndex;

                IPAddress failsafeIPAddress = null;
                if (unicastIpAddressCollection != null)
                {
                    // Step 3: Failsafe initialisation
                    this.m_currentInitializationStep++;
                    this.SendProgressMessage(Resources.SplashStatusInitializingFailsafe);

                    // The first IPv4 address outside the failsafe range is taken. IPv6 addresses
                    // and addresses inside the failsafe range are skipped. If none qualifies, the
                    // interface is reported as not operational.
                    foreach (UnicastIPAddressInformation ipInfo in unicastIpAddressCollection)
                    {
                        if (ipInfo.Address != null &&
                            AddressFamily.InterNetwork == ipInfo.Address.AddressFamily &&
                            !IPRoutingTableHelper.IsOwnFailsafeRange(ipInfo.Address))
                        {
                            failsafeIPAddress = ipInfo.Address;
                            break;
                        }
                    }

                    if (failsafeIPAddress != null)
                    {
                        // The updater may be created even when the call reports failure, so the
                        // progress handler is attached whenever the out value is not null. Only a
                        // successful call leads on to creating the upload manager.
                        initSuccessfull = this.m_firmwareUploadFactory.CreateFailsafeUpdater(failsafeIPAddress, failSafeNicName, out this.m_failsafeUpdater);
                        if (this.m_failsafeUpdater != null)
                        {
                            this.m_failsafeUpdater.SessionProgress +=
                                new EventHandler<EventArgs>(this.OnSessionProgress);
                        }

                        if (initSuccessfull)
                        {
                            // Step 4: FirmwareUploadManager initialisation.
                            this.m_currentInitializationStep++;
                            this.SendProgressMessage(Resources.SplashStatusInitializingUpdate);
                            this.m_firmwareUploadManager = this.m_firmwareUploadFactory.CreateFirmwareUploadManager(
                                this.m_userSettings,
                                failsafeIPAddress,
                                this.m_failsafeUpdater,
                                regionalSetting);
                            // This is subscribed before Initialize creates the event queue.
                            // OnEventReceived drops events while the queue is still null, so
                            // device information that arrives early is lost rather than queued.
                            this.m_firmwareUploadManager.DeviceInformationReceived +=
                                new EventHandler<PhysicalDeviceDiscoveryEventArgs>(this.OnEventReceived);
                        }
                    }
                    else
                    {
                        this.m_firmwareUploadFactory.UserNotifyNetworkInterfaceNotOperational(failSafeNicName);
                        initSuccessfull = false;
                    }
                }
                else
                {
                    this.m_firmwareUploadFactory.UserNotifyNetworkInterfaceNotOperational(failSafeNicName);
                    initSuccessfull = false;
                }
            }
            else
            {
                this.m_firmwareUploadFactory.UserNotifyNoNetworkInterfaceOperational(failSafeNicName);
                initSuccessfull = false;
            }

            if (initSuccessfull)
            {
                // The form is not shown yet at this point, so mainwindowCreated is false and the
                // event thread stays unstarted. OnShown starts it later.
                this.Initialize(true, false);
            }

            // An empty message makes SendProgressMessage send an empty string, which ends the
            // splash status.
            this.SendProgressMessage(String.Empty);

            return initSuccessfull;
        }

        /// <summary>
        /// Test if a position is persistent after a screen resolution change
        /// </summary>
        /// <param name="location">The size the window</param>
        /// <param name="size">the location of the window</param>
        /// <returns>If the window position has been persisted after screen resolution change</returns>
        internal static bool SizeAndLocationValid(Point location, Size size)
        {
            // The window must lie strictly inside the virtual screen, because every comparison is
            // strict. A window that touches any edge counts as invalid and keeps the default start
            // position. For example, with a virtual screen from 0 to 1920 wide, a location X of 0
            // already fails.
            return
                (location.X > SystemInformation.VirtualScreen.Left) &&
                (location.Y > SystemInformation.VirtualScreen.Top) &&
                ((location.X + size.Width) < SystemInformation.VirtualScreen.Right) &&
                ((location.Y + size.Height) < SystemInformation.VirtualScreen.Bottom);
        }

        /// <summary>
        /// Logs information about tftp progress
        /// </summary>
        /// <param name="sender">The sender</param>
        /// <param name="e">The event arguments</param>
        private void OnSessionProgress(object sender, EventArgs e)
        {
            var tftpProgressEventArgs = e as TftpProgressEventArgs;
            if (tftpProgressEventArgs != null &&
                this.m_failsafeDevicesWindow != null)
            {
                var host = this.m_failsafeUpdater.GetFailsafeDeviceHostName(tftpProgressEventArgs.Host);

                if (!string.IsNullOrEmpty(host))
                {
                    // A progress of 100 or more means the transfer is complete and the device is
                    // flashing. Zero up to 99 means recovery is in progress. A negative value
                    // reports an error.
                    if (tftpProgressEventArgs.Progress >= 100)
                    {
                        this.m_failsafeDevicesWindow.UpdateDeviceStatus(host, FailsafeDeviceStatus.Flashing);
                    }
                    else if (tftpProgressEventArgs.Progress >= 0)
                    {
                        this.m_failsafeDevicesWindow.UpdateDeviceStatus(host, FailsafeDeviceStatus.Recovering);
                    }
                    else
                    {
                        this.m_failsafeDevicesWindow.UpdateDeviceStatus(host, FailsafeDeviceStatus.Error);
                    }
                }
            }
        }

        /// <summary>
        /// Raised only when there is a subscriber. A blank message is sent as an empty string;
        /// otherwise the step number and the total are put into the splash format.
        /// </summary>
        private void SendProgressMessage(string message)
        {
            if (this.ProgressMessageEvent != null)
            {
                string messageToSend = String.Empty;
                if (!string.IsNullOrWhiteSpace(message))
                {
                    messageToSend = string.Format(CultureInfo.CurrentCulture, Resources.SplashStatusText, m_currentInitializationStep, NUMBER_OF_INITIALZATION_STEPS, message);
                }

                this.ProgressMessageEvent(this, new ProgressMessageEventArgs(messageToSend));
            }
        }

        /// <summary>
        /// Initialises the actual upload tool GUI.
        /// </summary>
        /// <param name="createNewLogFile">A flag which indicates wether or not to create a new log file.</param>
        /// <param name="mainwindowCreated">if set to <c>true</c> if the mainwindow has already been created.</param>
        private void Initialize(bool createNewLogFile, bool mainwindowCreated)
        {
            // Guarded by m_bInitialized so a second call does nothing. The options dialog calls
            // Teardown before calling this again.
            if (!this.m_bInitialized)
            {
                this.m_currentInitializationStep++;
                this.SendProgressMessage(Resources.SplashStatusInitializingBackground);

                // The queue and the thread are recreated on every initialization. A thread that
                // has finished cannot be started again.
                this.m_eventQueue = new BlockingQueue<EventArgs>();
                this.m_eventHandlerThread = new Thread(this.ProcessEvents);
                this.m_eventHandlerThread.Name = "GUI event handler";

                // if created from Program.Main the thread should not be started since the form is not yet shown, and
                // starting the thread will result in an InvalidOperationException from uploadControls when handling the
                // XXX._Indentified event.
                if (mainwindowCreated)
                {
                    this.m_eventHandlerThread.Start();
                }

                this.m_tcDevices.SelectedIndexChanged += new EventHandler(this.OnTabpageSelectedIndexChanged);

                this.m_firmwareUploadManager.LogicalDeviceDiscovered +=
                    new EventHandler<LogicalDeviceDiscoveryEventArgs>(this.OnEventReceived);
                this.m_firmwareUploadManager.FailsafeDeviceDiscovered +=
                    new EventHandler<DiscoveredDeviceEventArgs>(this.OnEventReceived);

                // Component-level progress and status are forwarded to the GUI only in advanced
                // mode.
                if (this.m_useAdvancedMode)
                {
                    this.m_firmwareUploadManager.ComponentUploadProgress +=
                        new EventHandler<GUIComponentProgressEventArgs>(this.OnEventReceived);
                    this.m_firmwareUploadManager.ComponentUploadStatus +=
                        new EventHandler<GUIComponentStatusEventArgs>(this.OnEventReceived);
                }

                this.m_firmwareUploadManager.LogicalDeviceUploadProgress +=
                    new EventHandler<GUILogicalDeviceProgressEventArgs>(this.OnEventReceived);
                this.m_firmwareUploadManager.LogicalDeviceUploadStatus +=
                    new EventHandler<GUILogicalDeviceStatusEventArgs>(this.OnEventReceived);
                this.m_firmwareUploadManager.LogicalDeviceConnectionStatus +=
                    new EventHandler<GUILogicalDeviceConnectionStatusEventArgs>(this.OnEventReceived);
                this.m_firmwareUploadManager.UploadInProgress
                    += new EventHandler<BooleanEventArgs>(this.OnUploadInProgress);
                this.m_firmwareUploadManager.LogMessage +=
                    new EventHandler<LogMessageEventArgs>(this.OnLogMessage);
                // Every handler is attached before Initialize, so events raised during manager
                // initialization reach the queue.
                this.m_firmwareUploadManager.Initialize(this.m_userSettings, createNewLogFile);

                this.m_currentInitializationStep++;
                this.SendProgressMessage(Resources.SplashStatusInitializingUserSettings);

                // The saved size and location are applied only when they still fit the current
                // screens. The saved window state is always applied.
                if (SizeAndLocationValid(this.m_userSettings.WindowLocation, this.m_userSettings.WindowSize))
                {
                    this.StartPosition = FormStartPosition.Manual;
                    this.Location = this.m_userSettings.WindowLocation;
                    this.Size = this.m_userSettings.WindowSize;
                }
                this.WindowState = this.m_userSettings.WindowState;
                // These handlers are attached after the saved bounds are restored, so restoring
                // them does not write back to the settings.
                this.SizeChanged += new EventHandler(this.OnWindowSizeLocationChanged);
                this.LocationChanged += new EventHandler(this.OnWindowSizeLocationChanged);

                this.m_tsmiShowAllcomponents.Visible = this.m_useAdvancedMode;
                this.availableUploadersToolStripMenuItem.Visible = this.m_useAdvancedMode;

                this.m_refreshTimer = new Timer();
                this.m_refreshTimer.Interval = 1000;
                this.m_refreshTimer.Tick += new EventHandler(this.OnRefreshTimerTick);
                this.m_refreshTimer.Start();

                // The stored key for the internal identity wins. When none exists, the factory
                // default key is registered. A failed registration is only logged, and the key is
                // still passed to the command handler.
                byte[] key = OcfHostInterface.Instance.GetPsk(this.m_defaultIdentityInternal);
                if (key == null)
                {
                    key = OmneoHostInterface.GetFactoryDefaultPsk();
                    if (!OcfHostInterface.Instance.AddPsk(this.m_defaultIdentityInternal, key))
                    {
                        OcfHostInterface.LogWarning("Failed to add default PSK to OcfHostInterface", new object[] { });
                    }
                }

                if (!OcpCommandHandlerController.Instance.SetPskKey(key))
                {
                    OcfHostInterface.LogWarning("OcpCommandHandlerController.Instance.SetPskKey returned false", new object[] { });                    
                }

                // Make sure the selected identity exists in options.xml and points to a valid identity
                if (string.IsNullOrEmpty(this.m_userSettings.SelectedIdentityUI) || !this.m_userSettings.Identities.Contains(this.m_userSettings.SelectedIdentityUI))
                {
                    this.m_userSettings.SelectedIdentityUI = this.m_defaultIdentityExternal;
                }
		
                this.m_userSettings.Store();

                this.m_bInitialized = true;
            }
        }

        /// <summary>
        /// Raised when the main window is first loaded.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnFormLoad(object sender, EventArgs e)
        {
            this.m_ixdalinBlueBrush = new LinearGradientBrush(this.panelIxdalinBlue.ClientRectangle, Color.FromArgb(98,140,178), Color.FromArgb(0, 59, 106), 90f);
            this.ResetMenustrip();
        }

        /// <summary>
        /// Delegate method for all possible events to add them to a queue which is then handled by the EventHandlerThread.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnEventReceived(object sender, EventArgs e)
        {
            // can be null if called from Mainwindow.InitializeForm. 
            if (this.m_eventQueue != null)
            {
                this.m_eventQueue.Enqueue(e);
            }
        }

        /// <summary>
        /// Handles all possible events which can result in a refresh of the actual GUI.
        /// </summary>
        private void ProcessEvents()
        {
            this.m_bEventHandlerRunning = true;
            while (this.m_bEventHandlerRunning)
            {
                EventArgs eventArgs = null;
                try
                {
                    // Dequeue blocks until an event arrives. An InvalidOperationException means
                    // the queue was closed, and that ends the loop.
                    eventArgs = this.m_eventQueue.Dequeue();
                }
                catch (InvalidOperationException)
                {
                    // Thread synchronized queue received a Close() at the same time as blocking on a Dequeue() operation.
                    this.m_bEventHandlerRunning = false;
                }

                if ((this.m_bEventHandlerRunning) && (eventArgs != null))
                {
                    // The event handling of the controls may fail. This may be because the form or controls are being created or
                    // destroyed on a different thread. In this case an InvalidOperationException is catched and the event handling is
                    // tried again.
                    try
                    {
                        // Handle the different events. (defer processing of event to caller safety context)
                        bool unhandled = true;
                        // Physical device information is passed to the failsafe updater and is not
                        // handled any further.
                        PhysicalDeviceDiscoveryEventArgs physicalDeviceEvent = eventArgs as PhysicalDeviceDiscoveryEventArgs;
                        if (physicalDeviceEvent != null)
                        {
                            this.m_failsafeUpdater.OnDeviceInformationReceived(this, physicalDeviceEvent);
                            unhandled = false;
                        }

                        LogicalDeviceDiscoveryEventArgs logicalDeviceEvent = eventArgs as LogicalDeviceDiscoveryEventArgs;
                        if (logicalDeviceEvent != null)
                        {
                            this.OnLogicalDeviceDiscovered(this, logicalDeviceEvent);
                            unhandled = false;
                        }

                        // The unhandled flag is true while no handler has taken the event. Each
                        // later type test runs only when the event is still unhandled.
                        if (unhandled)
                        {
                            GUIComponentProgressEventArgs componentUploadProgress = eventArgs as GUIComponentProgressEventArgs;
                            if (componentUploadProgress != null)
                            {
                                this.OnComponentUploadProgress(this, componentUploadProgress);
                                unhandled = false;
                            }
                        }

                        if (unhandled)
                        {
                            GUIComponentStatusEventArgs componentUploadStatus = eventArgs as GUIComponentStatusEventArgs;
                            if (componentUploadStatus != null)
                            {
                                this.OnComponentUploadStatus(this, componentUploadStatus);
                                unhandled = false;
                            }
                        }

                        if (unhandled)
                        {
                            GUILogicalDeviceProgressEventArgs logicalDeviceUploadProgress = eventArgs as GUILogicalDeviceProgressEventArgs;
                            if (logicalDeviceUploadProgress != null)
                            {
                                this.OnLogicalDeviceUploadProgress(this, logicalDeviceUploadProgress);
                                unhandled = false;
                            }
                        }

                        if (unhandled)
                        {
                            GUILogicalDeviceStatusEventArgs logicalDeviceUploadStatus = eventArgs as GUILogicalDeviceStatusEventArgs;
                            if (logicalDeviceUploadStatus != null)
                            {
                                this.OnLogicalDeviceUploadStatus(this, logicalDeviceUploadStatus);
                                unhandled = false;
                            }
                        }

                        if (unhandled)
                        {
                            GUILogicalDeviceConnectionStatusEventArgs logicalDeviceConnectionStatus = eventArgs as GUILogicalDeviceConnectionStatusEventArgs;
                            if (logicalDeviceConnectionStatus != null)
                            {
                                this.OnLogicalDeviceConnectionStatus(this, logicalDeviceConnectionStatus);
                                unhandled = false;
                            }
                        }

                        if (unhandled)
                        {
                            DiscoveredDeviceEventArgs discoveredDeviceEvent = eventArgs as DiscoveredDeviceEventArgs;
                            if (discoveredDeviceEvent != null)
                            {
                                // Only discoveries with the failsafe registration type are shown.
                                // Other discovered devices are ignored.
                                if (discoveredDeviceEvent.RegistrationType == "_dante-safe._udp.")
                                {
                                    this.OnFailsafeDeviceDiscovered(this, discoveredDeviceEvent);
                                    unhandled = false;
                                }
                            }
                        }
                    }
                    catch (InvalidOperationException invalidOperationException)
                    {
                        OcfHostInterface.LogError("Caught exception {0} {1} {2}", invalidOperationException.Message,invalidOperationException.Source,invalidOperationException.StackTrace);
                    }
                }                    
            }
        }

        /// <summary>
        /// Raises the refresh timer tick event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnRefreshTimerTick(object sender, EventArgs e)
        {
            // only refresh if there was a new upload progress we haven't processed yet.
            if (!this.m_bRefreshRequired)
            {
                List<DeviceUploadControl> controls = null;
                lock (this.m_locker)
                {
                    // A copy is taken under the lock so the loop does not iterate a dictionary
                    // that the event handlers may change.
                    controls = new List<DeviceUploadControl>(this.m_modelDevices.Values);
                }

                foreach (DeviceUploadControl control in controls)
                {
                    if (control.RefreshRequired)
                    {
                        this.m_bRefreshRequired = true;
                        break;
                    }
                }
            }

            // refresh is required.
            if (this.m_bRefreshRequired)
            {
                // Only the visible tab is redrawn. The other tabs redraw when they are selected.
                DeviceUploadControl selectedUploadControl = this.SelectedUploadControl;
                if (selectedUploadControl != null)
                {
                    selectedUploadControl.InvalidateAllListViews();
                }

                this.m_bRefreshRequired = false;
            }
        }

        /// <summary>
        /// Raises the form closing event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnFormClosing(object sender, FormClosingEventArgs e)
        {
            int numberOfDevicesUploading = 0;
            if (this.m_firmwareUploadManager != null)
            {
                numberOfDevicesUploading = this.m_firmwareUploadManager.NumberOfDevicesUploading;
            }

            // Closing is refused while any device is uploading. The message shows how many devices
            // are uploading.
            if (numberOfDevicesUploading > 0)
            {
                MessageBox.Show(string.Format(CultureInfo.InvariantCulture, Resources.DevicesUploading, numberOfDevicesUploading), Resources.ToolName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                e.Cancel = true;
                return;
            }

            // All other windows but the mainwindow need to be hidden before the mainwindow closes,
            // otherwise the formclosing events of those windows are called which then cause errors in the
            // FirmwareUploadTool.
            this.m_loggingWindow.Hide();
            this.m_failsafeDevicesWindow.Hide();
            this.Hide();

            // Teardown runs here and again in Dispose with the same arguments.
            this.Teardown(true, true);
            this.m_loggingWindow.Teardown();

            this.m_ixdalinBlueBrush.Dispose();
            this.m_ixdalinBlueBrush = null;

            this.m_firmwareUploadFactory.DestroyFirmwareUploadManager(this.m_firmwareUploadManager);
        }

        /// <summary>
        /// Called when the windows size location is changed.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnWindowSizeLocationChanged(object sender, EventArgs e)
        {
            // A minimized state is never stored. Bounds are stored only in the normal state, so a
            // maximized window keeps its last normal size.
            if (this.WindowState != FormWindowState.Minimized)
            {
                this.m_userSettings.WindowState = this.WindowState;
                if (this.WindowState != FormWindowState.Maximized)
                {
                    this.m_userSettings.WindowLocation = this.Location;
                    this.m_userSettings.WindowSize = this.Size;
                }
            }
        }

        /// <summary>
        /// Raises the options TSMI clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnOptionsTSMIClicked(object sender, EventArgs e)
        {
            this.m_menuStripLabel.Text = Resources.ConfigurationInProgress;
            this.m_optionsWindow = new OptionsWindow(this.m_defaultIdentityExternal, this.m_defaultIdentityInternal);
            this.m_optionsWindow.ImageFolder = this.m_userSettings.UserImageFolder;
            this.m_optionsWindow.IncludeImageSubDirs = this.m_userSettings.IncludeImageSubDirs;
            this.m_optionsWindow.MaxConcurrentUploads = this.m_userSettings.MaxConcurrentUploads;
            this.m_optionsWindow.UseSecureConnection = this.m_userSettings.UseSecureConnection;
            this.m_optionsWindow.Identities = new ReadOnlyCollection<string>(this.m_userSettings.Identities);
            this.m_optionsWindow.SelectedIdentity = this.m_userSettings.SelectedIdentity;

            if (DialogResult.OK == this.m_optionsWindow.ShowDialog())
            {
                // Applying the options rebuilds the whole GUI: tearing down clears all tabs and
                // devices, and Initialize starts a new event thread right away.
                this.Cursor = Cursors.WaitCursor;

                this.m_userSettings.UserImageFolder = this.m_optionsWindow.ImageFolder;
                this.m_userSettings.IncludeImageSubDirs = this.m_optionsWindow.IncludeImageSubDirs;
                this.m_userSettings.MaxConcurrentUploads = this.m_optionsWindow.MaxConcurrentUploads;
                this.m_userSettings.UseSecureConnection = this.m_optionsWindow.UseSecureConnection;
                this.m_userSettings.Identities = new List<string>(this.m_optionsWindow.Identities);
                this.m_userSettings.SelectedIdentityUI = this.m_optionsWindow.SelectedIdentity;
                this.m_userSettings.Store();

                this.Teardown(false, false);
                this.Initialize(false, true);

                // Restore mouse cursor
                this.Cursor = Cursors.Default;
            }
            else
            {
                this.ResetMenustrip();
            }

            this.m_optionsWindow.Dispose();
            this.m_optionsWindow = null;
        }

        /// <summary>
        /// Raises the exit TSMI clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnExitTSMIClicked(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Raises the show all components TSMI clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnShowAllComponentsTSMIClicked(object sender, EventArgs e)
        {
            this.m_tsmiShowAllcomponents.Checked = !this.m_tsmiShowAllcomponents.Checked;

            List<DeviceUploadControl> controls = null;
            lock (this.m_locker)
            {
                controls = new List<DeviceUploadControl>(this.m_modelDevices.Values);
            }

            foreach (DeviceUploadControl control in controls)
            {
                control.ShowAllComponents = this.m_tsmiShowAllcomponents.Checked;
            }
        }

        /// <summary>
        /// Raises the available uploaders TSMI clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnAvailableUploadersTSMIClicked(object sender, EventArgs e)
        {
            var supportedComponents = new List<string>();
            foreach (OcpComponent ocpComponent in this.m_firmwareUploadManager.SupportedComponents)
            {
                // Each OCP component value is cast through ushort to the matching Omneo component
                // so its name can be shown.
                OmneoComponent omneoComponent = (OmneoComponent)(ushort)ocpComponent;
                supportedComponents.Add(omneoComponent.ToString());
            }

#pragma warning disable CA2000
            this.m_availableUploadersWindow = new AvailableUploadersWindow(new ReadOnlyCollection<string>(supportedComponents));
#pragma warning restore CA2000
            this.m_availableUploadersWindow.ShowDialog();
            this.m_availableUploadersWindow.Dispose();
            this.m_availableUploadersWindow = null;
        }

        /// <summary>
        /// Raises the available firmware TSMI clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnAvailableFirmwareTSMIClicked(object sender, EventArgs e)
        {
#pragma warning disable CA2000
            this.m_availableFirmwareWindow = new AvailableFirmwareWindow(this.m_userSettings);
#pragma warning restore CA2000
            this.m_availableFirmwareWindow.AdvancedMode = this.m_useAdvancedMode;
            this.m_availableFirmwareWindow.SetAvailableFirmware(this.m_firmwareUploadManager.GetAvailableFirmware());
            this.m_availableFirmwareWindow.ShowDialog();
            this.m_availableFirmwareWindow.Dispose();
            this.m_availableFirmwareWindow = null;
        }

        /// <summary>
        /// Raises the failsafe device TSMI clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnFailSafeDevicesTSMIClicked(object sender, EventArgs e)
        {
            this.m_failsafeDevicesWindow.Show();
        }

        /// <summary>
        /// Raises the logging TSMI clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnLoggingTSMIClicked(object sender, EventArgs e)
        {
            this.m_loggingWindow.Show();
        }

        /// <summary>
        /// Raises the selected columns TSMI clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnSelectColumnsTSMIClicked(object sender, EventArgs e)
        {
            using (var selectColumnsWindow = new SelectColumnsWindow())
            {
                // Skip the component name column, because this is supposed to be always present in the list.
                var selectedColumns = new bool[7];
                Array.Copy(this.m_columnsVisible, 1, selectedColumns, 0, 7);
                selectColumnsWindow.VisibleColumns = selectedColumns;

                if (DialogResult.OK == selectColumnsWindow.ShowDialog())
                {
                    bool[] visibleColumns = new bool[12];
                    // The current 12 flags are copied first so that columns outside 1 to 7 stay as
                    // they are.
                    Array.Copy(this.m_columnsVisible, visibleColumns, 12);

                    // Skip the component name column, because this always present in the list.
                    Array.Copy(selectColumnsWindow.VisibleColumns, 0, visibleColumns, 1, 7);

                    List<DeviceUploadControl> controls = null;
                    lock (this.m_locker)
                    {
                        controls = new List<DeviceUploadControl>(this.m_modelDevices.Values);
                    }

                    foreach (DeviceUploadControl control in controls)
                    {
                        control.SetColumnsVisible(visibleColumns, this.m_columnWidths);
                    }
                    this.m_columnsVisible = visibleColumns;

                    this.m_userSettings.ColumnsVisible = this.m_columnsVisible;
                    this.m_userSettings.Store();
                }
            }
        }

        /// <summary>
        /// Raises the help TSMI clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnHelpTSMIClicked(object sender, EventArgs e)
        {
            Help.ShowHelp(this, this.helpProvider1.HelpNamespace);
        }

        /// <summary>
        /// Raises the about TSMI clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnAboutTSMIClicked(object sender, EventArgs e)
        {
            this.m_aboutBox.ShowDialog();
        }

        /// <summary>
        /// Raises the upload control column header clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnDevUploadControlColumnHeaderClicked(object sender, FirmwareColumnClickEventArgs e)
        {
            List<DeviceUploadControl> controls = null;
            lock (this.m_locker)
            {
                controls = new List<DeviceUploadControl>(this.m_modelDevices.Values);
            }

            foreach (DeviceUploadControl control in controls)
            {
                // The control that raised the event has already sorted itself. Only the other
                // controls are updated, so every tab keeps the same sorting.
                if (sender != control)
                {
                    control.ChangeColumnSorting(e.Column, e.Order);
                }
            }

            if (this.m_userSettings != null)
            {
                this.m_userSettings.ColumnSort = e.Column;
                this.m_userSettings.SortOrder = e.Order;
                this.m_userSettings.Store();
            }
        }

        /// <summary>
        /// Raises the column size changed event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnColumnSizeChanged(object sender, FirmwareColumnSizeChangedEventArgs e)
        {
            List<DeviceUploadControl> controls = null;
            lock (this.m_locker)
            {
                controls = new List<DeviceUploadControl>(this.m_modelDevices.Values);
            }

            foreach (DeviceUploadControl control in controls)
            {
                control.SetColumnWidth(e.ColumnIndex,  e.Size);
            }
            // ColumnIndex is used directly as an index into the 12-entry widths array.
            this.m_columnWidths[e.ColumnIndex] = e.Size;

            this.m_userSettings.ColumnWidths = this.m_columnWidths;
            this.m_userSettings.Store();
        }

        /// <summary>
        /// Raises the device upload control selected index changed event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnDeviceUploadControlSelectedIndexChanged(object sender, EventArgs e)
        {
            var uploadable = false;

            DeviceUploadControl uploadControl = null;

            lock (this.m_locker)
            {
                // SelectedTab is read without a null check. The event comes from a control that
                // sits on a tab, so a tab is selected.
                uploadControl = this.m_tcDevices.SelectedTab.Tag as DeviceUploadControl;
            }

            // The tab item has no tag when there are no actual discovered devices
            if ((uploadControl != null) && (uploadControl.AreSelectedItemsUploadable))
            {
                uploadable = true;
            }

            this.m_btnUpload.Enabled = uploadable;
        }

        /// <summary>
        /// Raises the upload button clicked event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnUploadButtonClicked(object sender, EventArgs e)
        {
            DeviceUploadControl uploadControl = this.SelectedUploadControl;
            this.m_selectFirmwareWindow = new SelectFirmwareWindow(this.m_firmwareUploadManager.GetAvailableFirmware(this.SelectedModelName), this.m_userSettings);

            if (DialogResult.OK == this.m_selectFirmwareWindow.ShowDialog())
            {
                string firmwarePath = this.m_selectFirmwareWindow.SelectedFirmware;
                OcfHostInterface.LogInfo("Selected firmware is {0}", firmwarePath);

                // uploadControl is used without a null check. The button is enabled only when the
                // selected tab has an upload control with uploadable items.
                ReadOnlyCollection<ulong> selectedDevices = uploadControl.SelectedDevices;
                OcfHostInterface.LogInfo("Selected {0} hosts", selectedDevices.Count);

                this.m_firmwareUploadManager.ScheduleUpload(selectedDevices, firmwarePath);
            }

            // The selection is cleared whether the dialog was confirmed or cancelled.
            uploadControl.UnselectAll();

            this.m_selectFirmwareWindow.Dispose();
            this.m_selectFirmwareWindow = null;
        }

        /// <summary>
        /// Raises the tabpage selected index changed event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnTabpageSelectedIndexChanged(object sender, EventArgs e)
        {
            // SelectedUploadControl is used without a null check here. Tabs are created only
            // together with their upload control, so a selected tab always carries one.
            this.SelectedUploadControl.UnselectAll();
            this.m_btnUpload.Enabled = false;
            this.ResetMenustrip();
        }

        /// <summary>
        /// Raises the failsafe device discovered event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnFailsafeDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
        {
            // Make sure the event is handled on the window thread.
            if (this.InvokeRequired)
            {
                // Invoke blocks the event thread until the window thread has handled the event, so
                // events are handled in the order they were queued.
                this.Invoke(new MethodInvoker(() =>
                {
                    this.OnFailsafeDeviceDiscovered(sender, e);
                }));
                return;
            }

            if (e.Added)
            {
                if (this.m_failsafeDevicesWindow != null)
                {
                    // Update the GUI such that the failsafe window appears
                    OcfHostInterface.LogInfo("[{0}] OnFailsafeDeviceDiscovered: HostName: {1} HostIpAddress: {2}", e.DeviceSpecific, e.HostName, e.HostIpAddress);
                    this.m_failsafeDevicesWindow.AddDevice(e.DeviceSpecific, e.HostName, FailsafeDeviceStatus.Idle);
                    this.m_failsafeDevicesWindow.Show();
                }
            }
            else
            {
                // Unlike the add branch, removal does not check for a null window.
                this.m_failsafeDevicesWindow.RemoveDevice(e.DeviceSpecific, e.HostName);
            }
        }

        /// <summary>
        /// Raises the logical device discovered event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnLogicalDeviceDiscovered(object sender, LogicalDeviceDiscoveryEventArgs e)
        {
            // Make sure the event is handled on the window thread.
            if (this.InvokeRequired)
            {
                this.Invoke(new MethodInvoker(() =>
                {
                    this.OnLogicalDeviceDiscovered(sender, e);
                }));
                return;
            }

            // The data structures and controls where also accessed from the Relay thread.
            lock (this.m_locker)
            {
                if (e.Added)
                {
                    bool displayDevice = true;

                    // See if the discovered device is in the list with filtered device names
                    if (this.m_deviceNames != null)
                    {
                        string deviceName = null;
                        // Leading Model Id
                        foreach (PhysicalDevice physicalDevice in e.DiscoveredDevice.PhysicalDevices.Values)
                        {
                            if (physicalDevice.ModelId == e.DiscoveredDevice.LeadingModelId)
                            {
                                deviceName = physicalDevice.DeviceName;
                                break;                            
                            }
                        }

                        displayDevice = this.m_deviceNames.Contains(deviceName);
                    }

                    // See if the discovered device is in the list with filtered model ids
                    if (displayDevice && (this.m_modelIds != null))
                    {
                        displayDevice = this.m_modelIds.Contains(e.DiscoveredDevice.LeadingModelId);
                    }

                    if (displayDevice)
                    {
                        // See if the model is already present.
                        TabPage modelTab;
                        // One tab and one upload control are created per model name. All later
                        // devices of that model go into the same control.
                        if (!this.m_modelTabs.TryGetValue(e.DiscoveredDevice.ModelName, out modelTab))
                        {
                            DeviceUploadControl newDeviceControl = new DeviceUploadControl(this.m_firmwareUploadManager.SupportedOmneoComponents, this.m_columnWidths, this.m_columnsVisible, this.m_tsmiShowAllcomponents.Checked, this.m_useAdvancedMode, this.m_userSettings.ColumnSort, this.m_userSettings.SortOrder);
                            newDeviceControl.SelectedIndexChanged += OnDeviceUploadControlSelectedIndexChanged;
                            newDeviceControl.ColumnSizeChanged += OnColumnSizeChanged;
                            newDeviceControl.ColumnHeaderClicked += OnDevUploadControlColumnHeaderClicked;

                            modelTab = new TabPage(e.DiscoveredDevice.ModelName);
                            modelTab.Tag = newDeviceControl;

                            newDeviceControl.Dock = DockStyle.Fill;
                            modelTab.Controls.Add(newDeviceControl);

                            this.m_modelTabs.Add(e.DiscoveredDevice.ModelName, modelTab);
                            this.m_tcDevices.TabPages.Add(modelTab);

                            this.m_modelDevices.Add(e.DiscoveredDevice.ModelName, newDeviceControl);
                        }

                        // Add the actual device to the existing upload control for this model.
                        this.m_modelDevices[e.DiscoveredDevice.ModelName].SetDevice(e);
                        // A logical or physical id keeps the first control it was mapped to.
                        // Repeated discoveries do not add it twice.
                        if (!this.m_logicalDevices.ContainsKey(e.DiscoveredDevice.LogicalDeviceId))
                        {
                            this.m_logicalDevices.Add(e.DiscoveredDevice.LogicalDeviceId, this.m_modelDevices[e.DiscoveredDevice.ModelName]);
                        }

                        foreach (ulong physicalId in e.DiscoveredDevice.PhysicalDevices.Keys)
                        {
                            if (!this.m_physicalDevices.ContainsKey(physicalId))
                            {
                                this.m_physicalDevices.Add(physicalId, this.m_modelDevices[e.DiscoveredDevice.ModelName]);
                            }
                        }
                    }
                }
            }

            this.ResetMenustrip();

            // A removal event also lands here, but only the menu strip and the refresh flag
            // change. No control is removed.
            this.m_bRefreshRequired = true;
        }

        /// <summary>
        /// Raises the logical device connection status event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnLogicalDeviceConnectionStatus(object sender, GUILogicalDeviceConnectionStatusEventArgs e)
        {
            // Make sure the event is handled on the window thread.
            if (this.InvokeRequired)
            {
                this.Invoke(new MethodInvoker(() =>
                {
                    this.OnLogicalDeviceConnectionStatus(sender, e);
                }));
                return;
            }

            var controls = new List<DeviceUploadControl>();
            // The data structures and controls where also accessed from the Relay thread.
            lock (this.m_locker)
            {
                // Status for several devices can map to the same control. Each control is called
                // once, and ids with no control are skipped.
                foreach (ulong id in e.Status.Keys)
                {
                    if (this.m_logicalDevices.ContainsKey(id) && !controls.Contains(this.m_logicalDevices[id]))
                    {
                        controls.Add(this.m_logicalDevices[id]);
                    }
                }
            }

            foreach (DeviceUploadControl control in controls)
            {
                if (control != null)
                {
                    control.OnLogicalConnectionStatus(e);
                }
            }

            this.m_bRefreshRequired = true;
        }

        /// <summary>
        /// Raises the logical device upload status event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnLogicalDeviceUploadStatus(object sender, GUILogicalDeviceStatusEventArgs e)
        {
            // Make sure the event is handled on the window thread.
            if (this.InvokeRequired)
            {
                this.Invoke(new MethodInvoker(() =>
                {
                    this.OnLogicalDeviceUploadStatus(sender, e);
                }));
                return;
            }

            var controls = new List<DeviceUploadControl>();
            // The data structures and controls where also accessed from the Relay thread.
            lock (this.m_locker)
            {
                foreach (ulong id in e.Status.Keys)
                {
                    if (this.m_logicalDevices.ContainsKey(id) && !controls.Contains(this.m_logicalDevices[id]))
                    {
                        controls.Add(this.m_logicalDevices[id]);
                    }
                }
            }

            foreach (DeviceUploadControl control in controls)
            {
                if (control != null)
                {
                    control.OnLogicalDeviceStatus(e);
                }
            }

            this.m_bRefreshRequired = true;
        }

        /// <summary>
        /// Raises the logical device upload progress event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnLogicalDeviceUploadProgress(object sender, GUILogicalDeviceProgressEventArgs e)
        {
            // Make sure the event is handled on the window thread.
            if (this.InvokeRequired)
            {
                this.Invoke(new MethodInvoker(() =>
                {
                    this.OnLogicalDeviceUploadProgress(sender, e);
                }));
                return;
            }

            var controls = new List<DeviceUploadControl>();
            // The data structures and controls where also accessed from the Relay thread.
            lock (this.m_locker)
            {
                foreach (ulong id in e.Progress.Keys)
                {
                    if (this.m_logicalDevices.ContainsKey(id) && !controls.Contains(this.m_logicalDevices[id]))
                    {
                        controls.Add(this.m_logicalDevices[id]);
                    }
                }
            }

            foreach (DeviceUploadControl control in controls)
            {
                if (control != null)
                {
                    control.OnLogicalDeviceProgress(e);
                }
            }

            this.m_bRefreshRequired = true;
        }

        /// <summary>
        /// Raises the component upload status event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnComponentUploadStatus(object sender, GUIComponentStatusEventArgs e)
        {
            // Make sure the event is handled on the window thread.
            if (this.InvokeRequired)
            {
                this.Invoke(new MethodInvoker(() =>
                {
                    this.OnComponentUploadStatus(sender, e);
                }));
                return;
            }

            var controls = new List<DeviceUploadControl>();
            // The data structures and controls where also accessed from the Relay thread.
            lock (this.m_locker)
            {
                // Component events are keyed by physical device id, while the logical events are
                // keyed by logical id.
                foreach (ulong id in e.Status.Keys)
                {
                    if (this.m_physicalDevices.ContainsKey(id) && !controls.Contains(this.m_physicalDevices[id]))
                    {
                        controls.Add(this.m_physicalDevices[id]);
                    }
                }
            }

            foreach (DeviceUploadControl control in controls)
            {
                if (control != null)
                {
                    control.OnUploadComponentStatus(e);
                }
            }

            this.m_bRefreshRequired = true;
        }

        /// <summary>
        /// Raises the component upload progress event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnComponentUploadProgress(object sender, GUIComponentProgressEventArgs e)
        {
            // Make sure the event is handled on the window thread.
            if (this.InvokeRequired)
            {
                this.Invoke(new MethodInvoker(() =>
                {
                    this.OnComponentUploadProgress(sender, e);
                }));
                return;
            }

            var controls = new List<DeviceUploadControl>();
            // The data structures and controls where also accessed from the Relay thread.
            lock (this.m_locker)
            {
                foreach (ulong id in e.Progress.Keys)
                {
                    if (this.m_physicalDevices.ContainsKey(id) && !controls.Contains(this.m_physicalDevices[id]))
                    {
                        controls.Add(this.m_physicalDevices[id]);
                    }
                }
            }

            foreach (DeviceUploadControl control in controls)
            {
                if (control != null)
                {
                    control.OnUploadComponentProgress(e);
                }
            }

            this.m_bRefreshRequired = true;
        }

        /// <summary>
        /// Raises the check for in progress upload event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnUploadInProgress(object sender, BooleanEventArgs e)
        {
            // Make sure the event is handled on the window thread.
            if (this.InvokeRequired)
            {
                // BeginInvoke does not wait, unlike the other handlers, so the upload manager
                // thread is not blocked.
                this.BeginInvoke(new MethodInvoker(() =>
                {
                    this.OnUploadInProgress(sender, e);
                }));
                return;
            }

            // Options and Exit are disabled while an upload runs. Options would rebuild the GUI,
            // and closing is blocked anyway.
            this.optionsToolStripMenuItem.Enabled = !e.IsSet;
            this.exitToolStripMenuItem.Enabled = !e.IsSet;
        }

        /// <summary>
        /// Raises the panel ixdalin blue paint event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnPanelIxdalinBluePaint(object sender, PaintEventArgs e)
        {
            if (this.m_ixdalinBlueBrush != null)
            {
                e.Graphics.FillRectangle(this.m_ixdalinBlueBrush, this.panelIxdalinBlue.ClientRectangle);
            }
        }

        /// <summary>
        /// Raises the log message event.
        /// </summary>
        /// <param name="sender">The object on which this event occurred.</param>
        /// <param name="e">The arguments of this event.</param>
        private void OnLogMessage(object sender, LogMessageEventArgs e)
        {
            // Only Info and Warning messages reach the logging window. Other levels are dropped
            // here.
            if ((e.LogLevel == LogLevel.Info) || (e.LogLevel == LogLevel.Warning))
            {
                // m_loggingWindow is null when in InitializeForm before Relay is initialized.
                if (this.m_loggingWindow != null)
                {
                    this.m_loggingWindow.LogMessage(e.Message);
                }
            }
        }

        /// <summary>
        /// Closes all upload controls.
        /// </summary>
        private void CloseUploadControls()
        {
            lock (this.m_locker)
            {
                foreach (DeviceUploadControl control in this.m_modelDevices.Values)
                {
                    control.SelectedIndexChanged -= OnDeviceUploadControlSelectedIndexChanged;
                    control.ColumnSizeChanged -= OnColumnSizeChanged;
                    control.ColumnHeaderClicked -= OnDevUploadControlColumnHeaderClicked;
                    control.Dispose();
                }
                // All four maps and the tabs are cleared together under the lock, so no map is
                // left pointing to a disposed control.
                this.m_modelDevices.Clear();

                this.m_logicalDevices.Clear();
                this.m_physicalDevices.Clear();

                if (0 < this.m_tcDevices.TabCount)
                {
                    this.m_tcDevices.TabPages.Clear();
                }
                this.m_modelTabs.Clear();
            }
        }

        /// <summary>
        /// Resets the menustrip.
        /// </summary>
        private void ResetMenustrip()
        {
            // Make sure the event is handled on the window thread.
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new MethodInvoker(() => this.ResetMenustrip()));
                return;
            }
            else
            {
                int iTotalDevices = 0;
                // This reads the dictionary without the lock, on the window thread.
                foreach (DeviceUploadControl control in this.m_modelDevices.Values)
                {
                    iTotalDevices += control.Devices;
                }

                if (this.m_tcDevices.SelectedTab != null)
                {
                    // With a tab selected, the text shows that tab's name, its device count and
                    // the total over all tabs.
                    this.m_menuStripLabel.Text = string.Format(CultureInfo.InvariantCulture, Resources.DiscoveredDevices, this.m_tcDevices.SelectedTab.Text, this.SelectedUploadControl.Devices, iTotalDevices);
                }
                else
                {
                    this.m_menuStripLabel.Text = Resources.DiscoveredZeroDevices;
                }
            }
        }

        /// <summary>
        /// Processes the Windows message and key.
        /// </summary>
        /// <param name="msg">The Windows message to process.</param>
        /// <param name="keyData">One of the <see cref="Keys"/> values that specifies the key to process.</param>
        /// <returns>True to only use this key, false to pass this key to the next handle to handle this key.</returns>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Ctrl+A selects all devices on the current tab. The key is still passed on to the
            // base class.
            if (keyData == (Keys.Control | Keys.A))
            {
                if (this.SelectedUploadControl != null)
                {
                    this.SelectedUploadControl.SelectAll();
                }
            }
            
            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>
        /// Raises the <see cref="E:System.Windows.Forms.Form.Shown" /> event.
        /// </summary>
        /// <param name="e">A <see cref="T:System.EventArgs" /> that contains the event data.</param>
        protected override void OnShown(EventArgs e)
        {
            // if in non advanced mode the event handling thread is not yet started since the Show method does not
            // return until the application is done.
            if (!this.m_eventHandlerThread.IsAlive)
            {
                this.m_eventHandlerThread.Start();
            }

            base.OnShown(e);
        }

        /// <summary>
        /// Releases unmanaged resources and performs other cleanup operations before the <see cref="T:System.Windows.Forms.UserControl" /> is reclaimed by garbage collection.
        /// </summary>
        /// <param name="disposing">True to release both managed and unmanaged resources; false to release only unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                this.Teardown(true, true);

                if (this.components != null)
                {
                    this.components.Dispose();
                }

                if (this.m_ixdalinBlueBrush != null)
                {
                    this.m_ixdalinBlueBrush.Dispose();
                }
            }

            base.Dispose(disposing);
        }
    }
}
