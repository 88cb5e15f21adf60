using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.FirmwareUploadTool.Helpers;
using Ixdalin.Omneo.FirmwareUploadTool.UI;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Gui;
using Microsoft.Win32;
using OmneoHelpers.Tests;
using Stubs.Devices;
using Xunit;

namespace FirmwareUploadTool.Tests
{
    /// <summary>
    /// The tool as Program.Main joins it (settings, factory, main window under the splash screen) on its own UI thread,
    /// against the device stand-in with TestDevices.xml; a .capfw file for model 201 lies in the image folder.
    /// </summary>
    public sealed class ToolSession : IDisposable
    {
        public const string ToolName = "Firmware Upload Tool";
        private const string FwutKey = @"Software\Ixdalin Security Systems\OMNEO Firmware Upload Tool";
        public readonly string ImageFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
        /// <summary>The user's settings file and key file, removed before and after the session, so it starts as a new user's.</summary>
        private static readonly string[] UserFiles = {
            Path.Combine(GuiConstants.UserDataFolder, "FirmwareUploadToolSettingsx" + (Environment.Is64BitProcess ? "64" : "86") + ".xml"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "FirmwareUploadHIConfig.ini") };
        public readonly List<string> SplashTexts = new List<string>();
        public UserGuiSettingsAccess Settings;
        public Mainwindow Window;
        private readonly Thread m_ui;

        public ToolSession()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            Array.ForEach(UserFiles, File.Delete);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(FwutKey))
            {
                key.SetValue("PluginPath", Path.Combine(dir, "UploadPlugins"));
                key.SetValue("FirmwarePath", ImageFolder);
            }
            DeviceNetwork.Start(Path.Combine(dir, "TestDevices.xml"));
            Capfw(ImageFolder, "2.0.0");

            ManualResetEvent shown = new ManualResetEvent(false);
            m_ui = new Thread(() =>
            {
                Settings = new UserGuiSettingsAccess();
                Settings.Load();
                Window = new Mainwindow(Settings, new FirmwareUploadFactory(), ToolName, typeof(FirmwareUploadFactory).Assembly,
                    UserSettings.DEFAULT_PSK_ID_EXTERNAL, UserSettings.DEFAULT_PSK_ID_INTERNAL, true, string.Empty, null, null);
                Window.Shown += (s, e) => shown.Set();
                Window.ProgressMessageEvent += (s, e) => SplashTexts.Add(e.Message);
                SplashScreen.RunSplashScreenApplication(ToolName, typeof(FirmwareUploadFactory).Assembly, Window, 0, new string[0]);
            });
            m_ui.SetApartmentState(ApartmentState.STA);
            m_ui.Start();
            Assert.True(shown.WaitOne(60000), "main window not shown");
        }

        /// <summary>A signed .capfw file for model 201 with a host processor image of the given version.</summary>
        public static string Capfw(string folder, string version)
        {
            CapfwTestFile file = new CapfwTestFile { LeadingModelId = 201, ModelName = "Model201", ModelVersion = version };
            file.AddImage((ushort)OcpComponent.HostProcessor, version, Encoding.ASCII.GetBytes("VERSION " + version + " " + (ushort)OcpComponent.HostProcessor + "\n" + new string('x', 3000)));
            return file.Write(Path.Combine(folder, "model201-" + version + ".capfw"));
        }

        public T Ui<T>(Func<T> func)
        {
            return (T)Window.Invoke(func);
        }

        public void Ui(Action action)
        {
            Window.Invoke(action);
        }

        /// <summary>Starts an action on the UI thread without waiting (it may open a modal dialog).</summary>
        public void Post(Action action)
        {
            Window.BeginInvoke(action);
        }

        /// <summary>Clicks a menu item or button of the main window (by field name) without waiting.</summary>
        public void Click(string field)
        {
            object item = WinFormsDriver.Field(Window, field);
            Post(() => item.GetType().GetMethod("PerformClick", Type.EmptyTypes).Invoke(item, null));
        }

        /// <summary>Waits until the probe, run on the UI thread, gives a value.</summary>
        public T WaitFor<T>(Func<T> probe, int timeout = 60000) where T : class
        {
            for (int waited = 0; waited < timeout; waited += 200)
            {
                T value = Ui(probe);
                if (value != null) return value;
                Thread.Sleep(200);
            }
            throw new TimeoutException("not seen in time");
        }

        public void WaitUntil(Func<bool> condition, int timeout = 60000)
        {
            WaitFor(() => condition() ? "yes" : null, timeout);
        }

        public TForm Dialog<TForm>() where TForm : Form
        {
            return WaitFor(() => Application.OpenForms.OfType<TForm>().FirstOrDefault(f => f.Visible));
        }

        public void Dispose()
        {
            Ui(() => Window.Close());
            m_ui.Join(30000);
            DeviceNetwork.Stop();
            Registry.LocalMachine.DeleteSubKeyTree(FwutKey, false);
            Directory.Delete(ImageFolder, true);
            Array.ForEach(UserFiles, File.Delete);
        }
    }
}
