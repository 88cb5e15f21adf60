using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Net;
using System.Net.NetworkInformation;
using System.Threading;
using System.Windows.Forms;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.Properties;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Gui;
using Ixdalin.Omneo.Interfaces;
using Ixdalin.Windows.Native;

namespace Ixdalin.Omneo.FirmwareUploadTool.Helpers
{
    /// <summary>
    /// Factory behind IFirmwareUploadFactory that picks the network adapter, builds the failsafe
    /// updater and the upload manager, and shows user messages owned by the splash form.
    /// </summary>
    public class FirmwareUploadFactory : IFirmwareUploadFactory
    {
        /// <summary>
        /// Method to return the zero-based index of the network interface to use for uploading.
        /// </summary>
        /// <param name="userSettings">Application settings.</param>
        /// <param name="selectedIndexName">Output for the name corresponding to the selected NIC index.</param>
        /// <param name="dnsSuffix">Output for the DNS suffix corresponding to the selected NIC index.</param>
        /// <param name="unicastAddresses">Output for the list of unicast addresses corresponding to the selected NIC index.</param>
        /// <returns>
        /// The zero-based index of the network interface to use for uploading.
        /// </returns>
        public int GetNetworkInterfaceIndex(IFirmwareUploadToolSettings userSettings, out string selectedIndexName, out string dnsSuffix, out UnicastIPAddressInformationCollection unicastAddresses)
        {
            selectedIndexName = string.Empty;
            dnsSuffix = string.Empty;
            unicastAddresses = null;
            // The saved index is passed by ref as the starting choice; the value returned is
            // whatever the selector leaves in it, which may differ from the saved setting.
            int selectedIndex = userSettings.NetworkInterfaceIndex;
            bool selected = false;
            // The out values start as empty strings and null, so a caller still gets defined
            // values if the selector does not assign them.
            NICSelector.SelectNIC(SplashScreen.SplashForm, Resources.ToolName, Resources.SelectNIC, true, false, ref selectedIndex, ref selectedIndexName, ref dnsSuffix, ref selected, ref unicastAddresses);
            return selectedIndex;
        }

        ///  <summary>
        ///  Method to create failsafe updater for a given interface.
        ///  </summary>
        ///  <param name="localAddress">The network interface whose address needs to be monitored for changes.</param>
        ///  <param name="interfaceName">The network interface name.</param>
        /// <param name="updater">The created failsafe updater for the given interface.</param>
        /// <returns>
        /// True if created the failsafe updater, false otherwise.
        /// </returns>
        public bool CreateFailsafeUpdater(IPAddress localAddress, string interfaceName, out IFailsafeUpdater updater)
        {
            // Starts true, so not finding a free private subnet still returns true with a null
            // updater; only the NullReferenceException path returns false.
            bool created = true;
            updater = null;

            try
            {
                IPAddress ipAddress, ipMask;
                // A free private IPv4 subnet is looked up relative to the local address; the
                // failsafe updater is only built when one is found.
                if (IPRoutingTableHelper.GetFreeIPv4PrivateSubnet(localAddress, out ipAddress, out ipMask))
                {
                    updater = new FailsafeUpdater(ipAddress, ipMask);
                }
                else
                {
                    // With no free subnet the user is warned but creation still counts as
                    // successful, so callers must check the updater for null as well as the return
                    // value.
                    ShowMessageBox(
                        SplashScreen.SplashForm,
                        string.Format(CultureInfo.CurrentUICulture, "{0}", Resources.FailsafeNotAvailable),
                        MessageBoxIcon.Exclamation);
                }
            }
            catch (NullReferenceException)
            {
                // Work around the timing issue on startup where the local NIC can momentarily appear to be operational for a host endpoint,
                // then swap to non operational simultaneously for all endpoints when altering the routes. In this case just do not create 
                // a failsafe updater and prompt user to manually select the working NIC on startup.
                ShowMessageBox(
                    SplashScreen.SplashForm,
                    string.Format(CultureInfo.CurrentUICulture, Resources.NICNotOperational, interfaceName),
                    MessageBoxIcon.Exclamation);
                // False tells the caller the adapter went non-operational during route changes, so
                // it can ask the user to pick another adapter.
                created = false;
            }

            return created;
        }

        /// <summary>
        /// Method to create firmware upload manager instance.
        /// </summary>
        /// <param name="userSettings">User application settings.</param>
        /// <param name="localAddress">IP address of a selected network interface, or null if selection has not been made.</param>
        /// <param name="failsafeUpdater">The failsafe updater for the selected network interface.</param>
        /// <param name="dnsSuffix">DNS suffix for the selected network interface used to set Omneo devices hostnames</param>
        /// <returns>The created firmware upload manager.</returns>
        public IFirmwareUploadManager CreateFirmwareUploadManager(IFirmwareUploadToolSettings userSettings, IPAddress localAddress, IFailsafeUpdater failsafeUpdater, string dnsSuffix)
        {
            // These components are handed to the controller as the set it updates.
            Collection<OmneoComponent> componentsToBeUpdated = new Collection<OmneoComponent>();
            componentsToBeUpdated.Add(OmneoComponent.Bootloader);
            componentsToBeUpdated.Add(OmneoComponent.Secondary);
            componentsToBeUpdated.Add(OmneoComponent.SecureBootloader);
            componentsToBeUpdated.Add(OmneoComponent.SecureSecondary);
            componentsToBeUpdated.Add(OmneoComponent.MDD);

            // The controller and the manager reference each other: the controller is built first,
            // then given the manager through SetFirmwareUploadManager before the manager is
            // returned.
            FirmwareUploadController upload = new FirmwareUploadController(userSettings.PluginFolders, componentsToBeUpdated, localAddress);
            FirmwareUploadManager manager = new FirmwareUploadManager(upload, failsafeUpdater, userSettings.FailsafePaths, dnsSuffix);
                // Without this call the controller would have no manager to work with, so it must
                // happen before the manager is used.
                upload.SetFirmwareUploadManager(manager);
                return manager;
        }

        /// <summary>
        /// Method to destroy firmware upload manager instance.
        /// </summary>
        /// <param name="manager">The manager instance.</param>
        public void DestroyFirmwareUploadManager(IFirmwareUploadManager manager)
        {
            ((FirmwareUploadManager)manager).Dispose();
        }

        /// <summary>
        /// Method to notify user of network interface not being operational.
        /// </summary>
        /// <param name="interfaceName">The network interface name.</param>
        public void UserNotifyNetworkInterfaceNotOperational(string interfaceName)
        {
            // The adapter name fills the resource format placeholder.
            ShowMessageBox(SplashScreen.SplashForm, string.Format(CultureInfo.CurrentCulture, Resources.NICNotOperational, interfaceName), MessageBoxIcon.Exclamation);
        }

        /// <summary>
        /// Method to notify user of no network interface being operational.
        /// </summary>
        /// <param name="interfaceName">The network interface name.</param>
        public void UserNotifyNoNetworkInterfaceOperational(string interfaceName)
        {
                // The interfaceName argument is not used; the message text has no placeholder.
                ShowMessageBox(SplashScreen.SplashForm, string.Format(CultureInfo.CurrentCulture, Resources.NoNICOperational), MessageBoxIcon.Exclamation);
        }

        /// <summary>
        /// Displays a message box.
        /// </summary>
        /// <param name="owner">The owner of the message box (optional).</param>
        /// <param name="text">The message text.</param>
        /// <param name="icon">The image icon (Information, Error, Warning, Question).</param>
        internal static void ShowMessageBox(Form owner, string text, MessageBoxIcon icon)
        {
            // The event makes the call block until the message box is closed on every path, so
            // callers on worker threads wait as they would on the UI thread.
            AutoResetEvent semaphore = new AutoResetEvent(false);
            // Calls from a thread other than the owner's are marshalled to the owner's UI thread,
            // because a window must be shown from the thread that created its owner.
            if (owner != null && owner.InvokeRequired)
            {
                owner.BeginInvoke(new MethodInvoker(delegate
                {
                    // The recursive call runs on the UI thread, where InvokeRequired is false, so
                    // it shows the box directly and returns.
                    ShowMessageBox(owner, text, icon);
                    // Wakes the worker thread waiting below once the box on the UI thread has
                    // closed.
                    semaphore.Set();
                }));
            }
            else
            {
                // A null owner skips marshalling and shows an unowned box on the calling thread.
                MessageBox.Show(owner, text, Resources.ToolName, MessageBoxButtons.OK, icon, MessageBoxDefaultButton.Button1, 0);
                semaphore.Set();
            }

            // On the UI-thread path the event is already set, so this returns at once; on the
            // marshalled path it blocks until the UI thread has finished.
            semaphore.WaitOne();
            semaphore.Dispose();
        }
    }
}
