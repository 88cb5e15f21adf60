/*
 * Starts the firmware upload tool. Main turns the command line into a CommandLineOptions object
 * and shows the usage text if parsing fails. A named mutex stops a second copy from running. Main
 * then loads the saved user and GUI settings and runs the main window under the splash screen
 * application. ParseCommandLineSettings reads the arguments as switch/value pairs, and an options
 * file can stand in for the separate switches.
 */
using Ixdalin.Omneo;
using Ixdalin.Omneo.FirmwareUploadTool.Helpers;
using Ixdalin.Omneo.FirmwareUploadTool.Properties;
using Ixdalin.Omneo.FirmwareUploadTool.UI;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Gui;
using Ixdalin.Omneo.Interfaces;
using System;
using System.Diagnostics;
using System.Globalization;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool
{
    internal static class Program
    {
        /// <summary>
        /// Help text.
        /// </summary>
        private static string HELPTEXT = string.Format(CultureInfo.InvariantCulture, "Usage: {0} [/advanced true||false /devices DEVICENAME1,..,DEVICENAMEn /modelIds MODELID1,..,MODELIDn /pskIdentity IDENTITY] || /optionsFileName filename.xml", Process.GetCurrentProcess().MainModule.FileName);

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        private static void Main(string[] args)
        {
            CommandLineOptions commandLineSettings = ParseCommandLineSettings(args);

            if (commandLineSettings != null)
            {
                bool aIsNewInstance;
                // The mutex is created already owned, so aIsNewInstance comes back false when
                // another process already holds a mutex with this name.
                Mutex mtx = new Mutex(true, "Firmware Upload Tool", out aIsNewInstance);
                if (aIsNewInstance)
                {
                    try
                    {
                        Application.EnableVisualStyles();
                        Application.SetCompatibleTextRenderingDefault(false);

                        // Load swallows missing-file, access and XML errors, so a first run or
                        // unreadable settings files leave the built-in defaults in place instead
                        // of stopping startup.
                        UserGuiSettingsAccess userSettings = new UserGuiSettingsAccess();
                        userSettings.Load();

                        // The main window gets the factory that picks the NIC and builds the
                        // upload manager, plus both the external and internal default PSK
                        // identities and the parsed command-line values.
                        SplashScreen.RunSplashScreenApplication(Resources.ToolName,
                            Assembly.GetExecutingAssembly(),
                            new Mainwindow(userSettings, new FirmwareUploadFactory(), Resources.ToolName,
                            Assembly.GetExecutingAssembly(),
                            UserSettings.DEFAULT_PSK_ID_EXTERNAL,
                            UserSettings.DEFAULT_PSK_ID_INTERNAL,
                            commandLineSettings.AdvancedMode,
                            commandLineSettings.PskIdentity,
                            commandLineSettings.DeviceNames,
                            commandLineSettings.ModelIds),
                            0,
                            args);
                    }
                    catch (Exception ex)
                    {
                        // ShowMessageBox marshals onto the splash form's thread when needed and
                        // blocks until the user closes the box, so the splash application is
                        // stopped only after the error has been read.
                        FirmwareUploadFactory.ShowMessageBox(SplashScreen.SplashForm, "Oops: " + ex.Message + ", " + ex.StackTrace, MessageBoxIcon.Exclamation);
                        SplashScreen.StopSplashScreenApplication();
                    }
                }
                else
                {
                    MessageBox.Show(Resources.AlreadyRunning, Resources.ToolName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, 0);
                }
                // This runs whether or not this process was the first instance, so the handle is
                // closed on both paths.
                mtx.Close();
                mtx = null;
            }
            else
            {
                // A null options object means the arguments could not be parsed, so the usage text
                // is shown and the tool exits without starting.
                MessageBox.Show(HELPTEXT, Resources.ToolName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, 0);
            }

        }


        /// <summary>
        /// Method to parse command line arguments.
        /// </summary>
        /// <param name="args">The command line arguments.</param>
        /// <returns>
        /// The command line options object if all options parsed ok, otherwise null.
        /// </returns>
        private static CommandLineOptions ParseCommandLineSettings(string[] args)
        {
            CommandLineOptions commandLineSettings = null;
            // True means the arguments are still valid; setting it to false stops both parsing
            // loops.
            bool argumentsValid = true;
            bool advanced = false;
            string[] devices = null;
            UInt64[] modelIds = null;
            string pskIdentity = string.Empty;
            string optionsFileName = null;

            if (args != null && args.Length > 0)
            {
                // Every switch must be followed by exactly one value, so an odd count, such as
                // "/a" alone, fails at once.
                if (args.Length % 2 == 0)
                {
                    // Switch names are matched case-insensitively, in long or one-letter form, and
                    // when a switch is repeated the last value wins.
                    for (int i = 0; argumentsValid && i < args.Length; i = i + 2)
                    {
                        if (args[i].Equals("/d", StringComparison.OrdinalIgnoreCase) || args[i].Equals("/devices", StringComparison.OrdinalIgnoreCase))
                        {
                            // Spaces are removed before splitting, so "/d "A, B"" gives the names
                            // "A" and "B".
                            devices = args[i + 1].Replace(" ", "").Split(',');
                        }
                        else if (args[i].Equals("/m", StringComparison.OrdinalIgnoreCase) || args[i].Equals("/modelids", StringComparison.OrdinalIgnoreCase))
                        {
                            string[] modelIdTexts = args[i + 1].Replace(" ", "").Split(',');
                            if (modelIdTexts != null && modelIdTexts.Length > 0)
                            {
                                modelIds = new UInt64[modelIdTexts.Length];
                                // A single bad entry invalidates the whole command line: "/m 12,x"
                                // stores 12, then fails on "x". An empty value gives one empty
                                // entry, which also fails to parse.
                                for (int j = 0; argumentsValid && j < modelIdTexts.Length; j++)
                                {
                                    UInt64 modelId;
                                    if (UInt64.TryParse(modelIdTexts[j], out modelId))
                                    {
                                        modelIds[j] = modelId;
                                    }
                                    else
                                    {
                                        argumentsValid = false;
                                    }
                                }
                            }
                        }
                        else if (args[i].Equals("/p", StringComparison.OrdinalIgnoreCase) || args[i].Equals("/pskidentity", StringComparison.OrdinalIgnoreCase))
                        {
                            pskIdentity = args[i + 1];
                        }
                        else if (args[i].Equals("/o", StringComparison.OrdinalIgnoreCase) || args[i].Equals("/optionsfileName", StringComparison.OrdinalIgnoreCase))
                        {
                            optionsFileName = args[i + 1];
                        }
                        else if (args[i].Equals("/a", StringComparison.OrdinalIgnoreCase) || args[i].Equals("/advanced", StringComparison.OrdinalIgnoreCase))
                        {
                            if (args[i + 1].Equals("t", StringComparison.OrdinalIgnoreCase) || args[i + 1].Equals("true", StringComparison.OrdinalIgnoreCase))
                            {
                                advanced = true;
                            }
                            else if (args[i + 1].Equals("f", StringComparison.OrdinalIgnoreCase) || args[i + 1].Equals("false", StringComparison.OrdinalIgnoreCase))
                            {
                                advanced = false;
                            }
                            else
                            {
                                argumentsValid = false;
                            }
                        }
                        else
                        {
                            // Any unrecognized switch, or a value sitting where a switch is
                            // expected, makes the whole command line invalid.
                            argumentsValid = false;
                        }
                    }
                }
                else
                {
                    argumentsValid = false;
                }
            }
            if (argumentsValid)
            {
                if (!string.IsNullOrEmpty(optionsFileName))
                {
                    // An options file cannot be combined with advanced mode, devices or model IDs.
                    // In that case commandLineSettings stays null and the usage text is shown. An
                    // explicit "/a false" still passes this check because it cannot be told apart
                    // from the default.
                    if (!advanced && devices == null && modelIds == null)
                    {
                        // All settings then come from the file, and any /p value on the command
                        // line is ignored on this path.
                        commandLineSettings = CommandLineOptions.Load(optionsFileName);
                    }
                }
                else
                {
                    commandLineSettings = new CommandLineOptions();
                    commandLineSettings.AdvancedMode = advanced;
                    commandLineSettings.DeviceNames = devices;
                    commandLineSettings.ModelIds = modelIds;
                    commandLineSettings.PskIdentity = pskIdentity;

                }
            }
            return commandLineSettings;
        }
    }
}
