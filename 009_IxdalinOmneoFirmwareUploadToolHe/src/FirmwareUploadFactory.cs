using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Net;
using System.Net.NetworkInformation;
using System.Windows.Forms;

using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.FirmwareUploadTool.Properties;
using Ixdalin.Omneo.Gui;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.Interfaces;
using Ixdalin.Windows.Native;

namespace Ixdalin.Omneo.FirmwareUploadTool.Helpers
{
    /// <summary>
    /// Helper class to encasulate the creation of the various objects used
    /// in the creation of the FirmwareUploadTool
    /// </summary>
    public class FirmwareUploadFactory : IFirmwareUploadFactory
    {
        /// <summary>
        /// Function to obtain the networkInterfaceindex that relates to the current connected network
        /// adapter.
        /// </summary>
        /// <param name="userSettings">Current settings used by the FirmwareUploadTool</param>
        /// <param name="selectedIndexName">Name of the selected network interface</param>
        /// <param name="dnsSuffix">Retrieves the Dns Sufffix of the selected NIC</param>
        /// <param name="unicastAddresses">Retrieves the unicast addresses of the selected NIC</param>
        /// <returns>
        /// Return the index of the current active network adapter or -1 if no
        /// active network adapter is found.
        /// </returns>
        public int GetNetworkInterfaceIndex(
            IFirmwareUploadToolSettings userSettings, 
            out string selectedIndexName, 
            out string dnsSuffix,
            out UnicastIPAddressInformationCollection unicastAddresses)
        {
            // The out parameters stay unassigned if this throws, which the compiler allows because
            // the method does not return normally.
            if (userSettings == null)
                throw new ArgumentNullException(nameof(userSettings));

            // The outs start empty so a caller gets defined values even when the selector changes
            // none of them.
            selectedIndexName = string.Empty;
            dnsSuffix = string.Empty;
            unicastAddresses = null;
            //get the users' selected network interface
            int selectedAdapter = userSettings.NetworkInterfaceIndex;

            //This will select a NIC if the user's settings has none selected or if
            //the selected index is inactive
            bool isIPv6Nic = false;
            // The selector may show a dialog owned by the splash form and may replace
            // selectedAdapter; whatever index it leaves is returned, so -1 reaches the caller
            // unchanged.
            NICSelector.SelectNIC(
                SplashScreen.SplashForm,
                Resources.ToolName,
                Resources.SelectNIC,
                /*bool listIPv4 =*/ true,
                /*bool listIPv6 =*/ false,
                ref selectedAdapter,
                ref selectedIndexName,
                ref dnsSuffix,
                ref isIPv6Nic,
                ref unicastAddresses);

            return selectedAdapter;
        }

        public bool CreateFailsafeUpdater(IPAddress localAddress, string interfaceName, out IFailsafeUpdater updater)
        {
            // Starts as true, so a missing free subnet still counts as operational: updater stays
            // null and only a warning is shown.
            bool isOperational = true;
            updater = null;

            try
            {
                IPAddress startOfCorporateRange;
                IPAddress endOfCorporateRange;
                // The start and end addresses are only used when the helper reports success; on
                // failure they are ignored.
                if (IPRoutingTableHelper.GetFreeIPv4PrivateSubnet(localAddress, out startOfCorporateRange, out endOfCorporateRange))
                {
                    // The updater covers the inclusive address range the helper found, away from
                    // the local address's routes.
                    updater = new FailsafeUpdater(startOfCorporateRange, endOfCorporateRange);
                }
                else
                {
                    //cannot find a suitable netmask
                    ShowMessageBox(
                        SplashScreen.SplashForm,
                        string.Format(CultureInfo.CurrentCulture, "{0}", Resources.FailsafeNotAvailable),
                        MessageBoxIcon.Warning);
                }
            }
            catch (NullReferenceException)  //if physical device is disconnected while in use
            {
                // Only a NullReferenceException is turned into the not-operational result; any
                // other exception propagates to the caller.
                ShowMessageBox(SplashScreen.SplashForm,
                    string.Format(CultureInfo.CurrentCulture, Resources.NICNotOperational, interfaceName),
                    MessageBoxIcon.Warning);
                // The false result is the only signal to the caller that the interface went away,
                // since updater is null in both failure paths.
                isOperational = false;
            }

            return isOperational;
        }

        public IFirmwareUploadManager CreateFirmwareUploadManager(
            IFirmwareUploadToolSettings userSettings,
            IPAddress localAddress,
            IFailsafeUpdater failsafeUpdater,
            string dnsSuffix)
        {
            if (userSettings == null)
                throw new ArgumentNullException(nameof(userSettings));

            // The set and order of components given to the controller is fixed here; adding a
            // component type means adding it to this list.
            OmneoComponent[] omneoComponents = {
                OmneoComponent.Application,
                OmneoComponent.Bootloader,
                OmneoComponent.DSP,
                OmneoComponent.DSPBootloader,
                OmneoComponent.Fabric,
            };

            Collection<OmneoComponent> components = new Collection<OmneoComponent>();
            foreach (OmneoComponent omneoComponent in omneoComponents)
            {
                components.Add(omneoComponent);
            }

            FirmwareUploadController uploadController;
            // The controller and manager refer to each other, so the controller is built first and
            // linked to the manager afterwards.
            uploadController = new FirmwareUploadController(userSettings.PluginFolders, components, localAddress);

            FirmwareUploadManager uploadManager;
            uploadManager = new FirmwareUploadManager(uploadController, failsafeUpdater, userSettings.FailsafePaths, dnsSuffix);

            // This must run before the manager is handed out, or the controller has no manager to
            // report to.
            uploadController.SetFirmwareUploadManager(uploadManager);

            return uploadManager;
        }

        /// <summary>
        /// The cast throws InvalidCastException for any other IFirmwareUploadManager
        /// implementation, and a null manager throws on Dispose.
        /// </summary>
        public void DestroyFirmwareUploadManager(IFirmwareUploadManager manager)
        {
            ((FirmwareUploadManager)manager).Dispose();
        }

        public void UserNotifyNetworkInterfaceNotOperational(string interfaceName)
        {
            ShowMessageBox(
                SplashScreen.SplashForm,
                string.Format(CultureInfo.CurrentCulture, Resources.NICNotOperational, interfaceName),
                MessageBoxIcon.Warning);
        }

        public void UserNotifyNoNetworkInterfaceOperational(string interfaceName)
        {
            // interfaceName is not used; the message has no placeholder.
            ShowMessageBox(
                SplashScreen.SplashForm,
                string.Format(CultureInfo.CurrentCulture, Resources.NoNICOperational),
                MessageBoxIcon.Warning);
        }

        /// <summary>
        /// Shows a modal box on the owner's UI thread and blocks the caller until the user closes
        /// it. With a null owner the box is shown on the calling thread with no owner.
        /// </summary>
        internal static void ShowMessageBox(Form owner, string text, MessageBoxIcon icon)
        {
            // The event is disposed only after WaitOne returns, so the marshalled delegate can
            // still Set it safely.
            using (System.Threading.AutoResetEvent semaphore = new System.Threading.AutoResetEvent(false))
            {
                // Display the message box in the context of the owner's thread.
                if ((owner != null) && owner.InvokeRequired)
                {
                    // BeginInvoke queues the call, so if the UI thread is itself blocked waiting
                    // on this caller the two threads deadlock.
                    owner.BeginInvoke(
                        (MethodInvoker)(() =>
                        {
                            // Recursively call this function in the context of the owner's thread
                            ShowMessageBox(owner, text, icon);
                            // The recursive call has already waited on its own event; this Set
                            // releases the waiting worker thread.
                            semaphore.Set();
                        }));
                }
                else
                {
                    MessageBox.Show(
                        owner,
                        text,
                        Resources.ToolName,
                        MessageBoxButtons.OK,
                        icon,
                        MessageBoxDefaultButton.Button1);
                    // Set before WaitOne, so on the UI thread the wait returns at once.
                    semaphore.Set();
                }
                // Block until the message box handler sets the semaphore
                semaphore.WaitOne();
            }
        }

    }
}
