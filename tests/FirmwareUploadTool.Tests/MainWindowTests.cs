/*
 * Drives the firmware upload tool's real main window against devices on the device network,
 * through its menus, dialogs and list controls. One ToolSession is shared by every test in the
 * class, so its window, discovered devices and saved settings carry over from test to test.
 * Controls are reached by their private field names through WinFormsDriver, and control access is
 * wrapped in the session's Ui and Post helpers. Discovery and uploads run in the background, so
 * the tests poll with WaitFor and WaitUntil instead of asserting at once.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.Cryptography;
using Ixdalin.Omneo.FirmwareUploadTool.Helpers;
using Ixdalin.Omneo.FirmwareUploadTool.UI;
using Ixdalin.Omneo.FirmwareUploadTool.UI.Controls;
using Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Gui;
using Oca.HostInterface.Interfaces;
using Stubs.Devices;
using Xunit;

namespace FirmwareUploadTool.Tests
{
    /// <summary>The main window and its dialogs, driven through their own controls.</summary>
    public class MainWindowTests : IClassFixture<ToolSession>
    {
        /// <summary>
        /// The shared session: xUnit creates it once for the class and passes the same instance to
        /// each test's constructor.
        /// </summary>
        private readonly ToolSession m_tool;

        public MainWindowTests(ToolSession tool)
        {
            m_tool = tool;
        }

        private TabControl Tabs
        {
            // The window's tab control. Each tab page's Tag holds the DeviceUploadControl of one
            // device model.
            get { return WinFormsDriver.Field<TabControl>(m_tool.Window, "m_tcDevices"); }
        }

        /// <summary>The upload control of the tab that lists the named device, once it is listed.</summary>
        private DeviceUploadControl ControlOf(string deviceName)
        {
            // Polls until some tab's control has a row whose first column is the name, so every
            // caller also waits for discovery. The tab is reached later through the control's
            // Parent.
            return m_tool.WaitFor(() => Tabs.TabPages.Cast<TabPage>().Select(t => (DeviceUploadControl)t.Tag)
                .FirstOrDefault(c => Rows(c).Any(r => r[0] == deviceName)));
        }

        /// <summary>The texts of the collapsed list's rows (run on the UI thread).</summary>
        private static List<string[]> Rows(DeviceUploadControl control)
        {
            ListView list = WinFormsDriver.Field<ListView>(control, "m_lvCollapsed");
            // The list is virtual, so rows are read by index up to VirtualListSize.
            return Enumerable.Range(0, list.VirtualListSize)
                .Select(i => list.Items[i].SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text).ToArray()).ToList();
        }

        private T Dialog<T>(Func<T, bool> done) where T : Form
        {
            // Waits for a dialog of type T to appear, then until the given condition on it holds,
            // such as its list being filled.
            T form = m_tool.Dialog<T>();
            m_tool.WaitUntil(() => done(form));
            return form;
        }

        [Fact]
        public void ListsTheDiscoveredDevicesOnATabPerModel()
        {
            // Amp and CAP devices must land on different tabs. The amp tab then holds both amps,
            // and the window has exactly two tabs.
            DeviceUploadControl amps = ControlOf("gui-amp-1");
            DeviceUploadControl cap = ControlOf("gui-cap-1");
            Assert.NotSame(amps, cap);
            m_tool.WaitUntil(() => amps.Devices == 2 && Tabs.TabCount == 2);

            // Column 2 ends in the device's identifier, and column 9 shows the host processor
            // version in 1.00.0000 form.
            string[] row = m_tool.Ui(() => Rows(amps).First(r => r[0] == "gui-amp-1"));
            Assert.EndsWith("1C44000201", row[2]);
            Assert.Equal("1.00.0000", row[9]);
            Assert.Contains("Step 1 of 6: Initializing user interface...", m_tool.SplashTexts);
            // Selecting the amp tab makes the status bar report that tab's discovery counts after
            // the tab's name.
            m_tool.Ui(() => Tabs.SelectedTab = (TabPage)amps.Parent);
            m_tool.WaitUntil(() => WinFormsDriver.Field<ToolStripStatusLabel>(m_tool.Window, "m_menuStripLabel").Text.StartsWith(Tabs.SelectedTab.Text + ": discovered [2] of [3] devices"));
        }

        [Fact]
        public void UploadsAFirmwareFileToTheSelectedDevicesWithProgressAndResult()
        {
            DeviceUploadControl amps = ControlOf("gui-amp-2");
            // The window's upload manager, taken from its private field so the test can count the
            // progress events it raises.
            IFirmwareUploadManager manager = WinFormsDriver.Field<IFirmwareUploadManager>(m_tool.Window, "m_firmwareUploadManager");
            int progressEvents = 0;
            manager.LogicalDeviceUploadProgress += (s, e) => progressEvents++;

            m_tool.Ui(() => Tabs.SelectedTab = (TabPage)amps.Parent);
            // Selects gui-amp-2 by its row index, then waits up to 10 s for the Upload button to
            // enable.
            m_tool.Ui(() => WinFormsDriver.Field<ListView>(amps, "m_lvCollapsed").SelectedIndices.Add(Rows(amps).FindIndex(r => r[0] == "gui-amp-2")));
            m_tool.WaitUntil(() => WinFormsDriver.Field<Button>(m_tool.Window, "m_btnUpload").Enabled, 10000);
            m_tool.Click("m_btnUpload");
            // The firmware dialog must list exactly one image before that image is picked and
            // started.
            SelectFirmwareWindow select = Dialog<SelectFirmwareWindow>(f => WinFormsDriver.Field<ListView>(f, "m_lvFirmware").Items.Count == 1);
            m_tool.Ui(() =>
            {
                WinFormsDriver.Field<ListView>(select, "m_lvFirmware").Items[0].Selected = true;
                WinFormsDriver.Field<Button>(select, "m_startBtn").PerformClick();
            });

            m_tool.WaitUntil(() => manager.NumberOfDevicesUploading > 0);
            // Closing during an upload is refused with a message box. The close is queued with
            // Post because the box is modal, and the test must go on to find and close it.
            m_tool.Post(() => m_tool.Window.Close());
            // The message box is matched by type name, and its text is read from its private
            // msgbox_text field.
            Form refused = m_tool.WaitFor(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm"));
            Assert.StartsWith("Firmware upload in progress on [1] devices.", m_tool.Ui(() => WinFormsDriver.Field<string>(refused, "msgbox_text")));
            m_tool.Ui(() => refused.Close());

            // An upload can take long, so status column 10 gets up to 120 s to read Finished. The
            // device must then report host processor version 2.0.0, which the list shows as
            // 2.00.0000.
            m_tool.WaitUntil(() => Rows(amps).First(r => r[0] == "gui-amp-2")[10] == "Finished", 120000);
            Assert.True(progressEvents > 0);
            Assert.Equal("2.0.0", DeviceNetwork.Devices.First(d => d.Name == "gui-amp-2").GetVersion((ushort)OcpComponent.HostProcessor).ToString());
            m_tool.WaitUntil(() => Rows(amps).First(r => r[0] == "gui-amp-2")[9] == "2.00.0000");
        }

        [Fact]
        public void ViewMenuShowsComponentsUploadersFirmwareFailsafeDevicesLoggingAndColumns()
        {
            DeviceUploadControl amps = ControlOf("gui-amp-1");

            // Toggling the item twice checks that the flag follows each click and ends back off
            // for the other tests.
            m_tool.Click("m_tsmiShowAllcomponents");
            m_tool.WaitUntil(() => amps.ShowAllComponents);
            m_tool.Click("m_tsmiShowAllcomponents");
            m_tool.WaitUntil(() => !amps.ShowAllComponents);

            m_tool.Click("availableUploadersToolStripMenuItem");
            AvailableUploadersWindow uploaders = Dialog<AvailableUploadersWindow>(f => WinFormsDriver.Field<ListView>(f, "m_lvUploaders").Items.Count > 0);
            Assert.Contains("HostProcessor", m_tool.Ui(() => WinFormsDriver.Field<ListView>(uploaders, "m_lvUploaders").Items.Cast<ListViewItem>().Select(i => i.Text).ToList()));
            m_tool.Ui(() => uploaders.Close());

            m_tool.Click("availableFirmwareToolStripMenuItem");
            AvailableFirmwareWindow firmware = Dialog<AvailableFirmwareWindow>(f => WinFormsDriver.Field<ListView>(f, "m_lvFirmware").Items.Count > 0);
            ListView firmwareList = WinFormsDriver.Field<ListView>(firmware, "m_lvFirmware");
            // Checks the column headers, then the first row: model, component and version of the
            // single firmware file, whose name ends in .capfw.
            Assert.Equal(new[] { "Model name", "Component", "Version", "Description", "Size", "File name" }, m_tool.Ui(() => firmwareList.Columns.Cast<ColumnHeader>().Select(c => c.Text).ToArray()));
            string[] firmwareRow = m_tool.Ui(() => firmwareList.Items[0].SubItems.Cast<ListViewItem.ListViewSubItem>().Select(i => i.Text).ToArray());
            Assert.Equal(new[] { "Model201", "HostProcessor", "2.0.0" }, firmwareRow.Take(3));
            Assert.EndsWith(".capfw", firmwareRow[5]);
            m_tool.Ui(() => firmware.Close());

            m_tool.Click("failsafedevicesToolStripMenuItem");
            FailsafeDevicesWindow failsafe = m_tool.Dialog<FailsafeDevicesWindow>();
            m_tool.Ui(() => failsafe.Close());
            Assert.False(m_tool.Ui(() => failsafe.Visible));

            m_tool.Click("loggingToolStripMenuItem");
            LoggingWindow logging = m_tool.Dialog<LoggingWindow>();
            m_tool.WaitUntil(() => logging.LogText.Length > 0);
            m_tool.Ui(() => logging.Close());

            m_tool.Click("selectColumnsToolStripMenuItem");
            SelectColumnsWindow columns = m_tool.Dialog<SelectColumnsWindow>();
            m_tool.Ui(() =>
            {
                // Seven flags, one per list column. After accepting, the test waits for the saved
                // settings and checks that column 1 of the list has a width, so the choice reached
                // both.
                columns.VisibleColumns = new[] { true, true, false, false, true, false, false };
                columns.AcceptButton.PerformClick();
            });
            m_tool.WaitUntil(() => m_tool.Settings.ColumnsVisible[1] && m_tool.Settings.ColumnsVisible[5] && !m_tool.Settings.ColumnsVisible[3]);
            Assert.True(m_tool.Ui(() => WinFormsDriver.Field<ListView>(amps, "m_lvCollapsed").Columns[1].Width > 0));
        }

        [Fact]
        public void OptionsSetImagesUploadsSecureConnectionAndKeys()
        {
            ControlOf("gui-amp-1");
            // A new subfolder of the session's image folder, so the saved value differs from the
            // folder restored at the end.
            string folder = Directory.CreateDirectory(Path.Combine(m_tool.ImageFolder, "sub")).FullName;

            m_tool.Click("optionsToolStripMenuItem");
            OptionsWindow options = m_tool.Dialog<OptionsWindow>();
            m_tool.Ui(() =>
            {
                options.ImageFolder = folder;
                options.IncludeImageSubDirs = true;
                options.MaxConcurrentUploads = 3;
                options.UseSecureConnection = true;
            });
            // Manage keys and Add... open modal dialogs, so they are clicked through Post, and the
            // opened dialogs are then awaited with Dialog.
            m_tool.Post(() => WinFormsDriver.Field<Button>(options, "m_btnManageKeys").PerformClick());
            ManageSecurityKeysWindow keys = m_tool.Dialog<ManageSecurityKeysWindow>();
            m_tool.Post(() => keys.Controls.OfType<Button>().First(b => b.Text == "Add...").PerformClick());
            PSKEditWindow edit = m_tool.Dialog<PSKEditWindow>();
            m_tool.Ui(() =>
            {
                WinFormsDriver.Field<TextBox>(edit, "m_tbName").Text = "site-key";
                WinFormsDriver.Field<TextBox>(edit, "m_tbPassword").Text = "secret";
                // A confirmation that differs from the password keeps OK disabled. Once the two
                // match, OK is clicked.
                WinFormsDriver.Field<TextBox>(edit, "m_tbConfirmPW").Text = "secre";
                Assert.False(WinFormsDriver.Field<Button>(edit, "m_btnOK").Enabled);
                WinFormsDriver.Field<TextBox>(edit, "m_tbConfirmPW").Text = "secret";
                WinFormsDriver.Field<Button>(edit, "m_btnOK").PerformClick();
            });
            m_tool.WaitUntil(() => !edit.Visible);
            m_tool.Ui(() => ((Button)keys.AcceptButton).PerformClick());
            m_tool.WaitUntil(() => options.Identities.Contains("site-key"));
            // Once the key dialog is accepted, the host interface already holds the PSK derived
            // from the password at the interface's maximum PSK length.
            Assert.Equal(CryptoUtilities.DerivePskFromPassword("secret", OcfHostInterface.MaximumPskLength), OcfHostInterface.Instance.GetPsk("site-key"));

            m_tool.Ui(() =>
            {
                options.SelectedIdentity = "site-key";
                WinFormsDriver.Field<Button>(options, "btnOk").PerformClick();
            });
            m_tool.WaitUntil(() => m_tool.Settings.MaxConcurrentUploads == 3);
            Assert.Equal(folder, m_tool.Settings.UserImageFolder);
            Assert.True(m_tool.Settings.IncludeImageSubDirs);
            Assert.True(m_tool.Settings.UseSecureConnection);
            Assert.Equal("site-key", m_tool.Settings.SelectedIdentityUI);
            Assert.Equal(CryptoUtilities.DerivePskFromPassword("secret", OcfHostInterface.MaximumPskLength), OcfHostInterface.Instance.GetPsk("site-key"));
            // A new settings object loaded from storage must hold the same folder, count, secure
            // flag and identity, so the choices were persisted and not only kept in memory.
            UserGuiSettingsAccess restarted = new UserGuiSettingsAccess();
            restarted.Load();
            Assert.Equal(Tuple.Create(folder, 3, true, "site-key"), Tuple.Create(restarted.UserImageFolder, restarted.MaxConcurrentUploads, restarted.UseSecureConnection, restarted.SelectedIdentityUI));
            Assert.Contains("site-key", restarted.Identities);
            // The test expects that building a Mainwindow with the site-key identity switches
            // secure connection back on in the settings it is given.
            restarted.UseSecureConnection = false;
            m_tool.Ui(() => new Mainwindow(restarted, new FirmwareUploadFactory(), ToolSession.ToolName, typeof(FirmwareUploadFactory).Assembly,
                UserSettings.DEFAULT_PSK_ID_EXTERNAL, UserSettings.DEFAULT_PSK_ID_INTERNAL, false, "site-key", null, null));
            Assert.True(restarted.UseSecureConnection);

            m_tool.Click("optionsToolStripMenuItem");
            options = m_tool.Dialog<OptionsWindow>();
            m_tool.Ui(() =>
            {
                // Restores the session's image folder and a plain connection. The final ControlOf
                // waits until gui-amp-1 is listed again.
                options.ImageFolder = m_tool.ImageFolder;
                options.UseSecureConnection = false;
                WinFormsDriver.Field<Button>(options, "btnOk").PerformClick();
            });
            m_tool.WaitUntil(() => !m_tool.Settings.UseSecureConnection);
            ControlOf("gui-amp-1");
        }

        [Fact]
        public void AboutShowsTheToolAndItsVersion()
        {
            m_tool.Click("aboutToolStripMenuItem");
            AboutBox about = m_tool.Dialog<AboutBox>();
            string[] texts = m_tool.Ui(() => about.Controls.OfType<Label>().Select(l => l.Text).ToArray());
            Assert.Contains(ToolSession.ToolName, texts);
            // The version label is built from the tool assembly's four-part version, as "Version
            // x.y.z.w." with a closing period.
            Assert.Contains("Version " + typeof(FirmwareUploadFactory).Assembly.GetName().Version + ".", texts);
            m_tool.Ui(() => ((Button)about.AcceptButton).PerformClick());
        }

        [Fact]
        public void ColumnSortingIsSharedByAllTabsAndTheLayoutIsSaved()
        {
            DeviceUploadControl amps = ControlOf("gui-amp-1");
            DeviceUploadControl cap = ControlOf("gui-cap-1");

            // The size set here must show up as the saved WindowSize below.
            m_tool.Ui(() => m_tool.Window.Size = new Size(950, 700));
            // OnColumnClick is protected on ListView, so reflection calls it to act as a header
            // click on column 2 of the amp list.
            m_tool.Ui(() => typeof(ListView).GetMethod("OnColumnClick", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(WinFormsDriver.Field<ListView>(amps, "m_lvCollapsed"), new object[] { new ColumnClickEventArgs(2) }));

            // A click on the sorted column turns its order; every tab follows the clicked one.
            EXListView clicked = WinFormsDriver.Field<EXListView>(amps, "m_lvCollapsed");
            EXListView other = WinFormsDriver.Field<EXListView>(cap, "m_lvCollapsed");
            Assert.Equal(m_tool.Ui(() => Tuple.Create(clicked.SortColumn, clicked.Order)), m_tool.Ui(() => Tuple.Create(other.SortColumn, other.Order)));
            // Sorting is saved right away: a freshly loaded settings object holds the same column,
            // order and window size.
            UserGuiSettingsAccess saved = new UserGuiSettingsAccess();
            saved.Load();
            Assert.Equal(m_tool.Ui(() => Tuple.Create(clicked.SortColumn, clicked.Order)), Tuple.Create(saved.ColumnSort, saved.SortOrder));
            Assert.Equal(new Size(950, 700), saved.WindowSize);

            // A click on another column sorts it ascending, as its up arrow shows.
            m_tool.WaitUntil(() => amps.Devices == 2);
            // Column 0 is clicked only after both amps are listed, so an ascending sort must put
            // gui-amp-1 before gui-amp-2.
            m_tool.Ui(() => typeof(ListView).GetMethod("OnColumnClick", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(clicked, new object[] { new ColumnClickEventArgs(0) }));
            Assert.Equal("up", m_tool.Ui(() => clicked.Columns[0].ImageKey));
            Assert.Equal(new[] { "gui-amp-1", "gui-amp-2" }, m_tool.Ui(() => Rows(amps).Select(r => r[0]).ToArray()));
        }
    }
}
