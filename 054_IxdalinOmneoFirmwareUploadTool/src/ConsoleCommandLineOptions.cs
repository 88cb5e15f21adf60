/*
 * Turns the tool's command-line arguments into a validated options object, or into null after
 * printing why. Parse reads the arguments as option/value pairs. It collects per-index entries of
 * one firmware file plus a device list, keyed by the numeric suffix of /firmwareN and /devicesN;
 * no suffix means index 0. SetDevices and SetCAPFWFile each fill one half of an entry, in either
 * order. Every entry is then checked for a complete, existing and loadable firmware file, and only
 * after that are the entries handed to SetCapFWFileToDeviceName on a new instance, along with the
 * interface index and secure flag.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Ixdalin.Omneo.FirmwareImageHandling;

namespace Ixdalin.Omneo.FirmwareUploadTool
{
    public class ConsoleCommandLineOptions
    {
        /// <summary>
        /// Maps a firmware file path to the device names that receive it. It is filled only by
        /// SetCapFWFileToDeviceName and is exposed read-only through CapFWFileToDeviceNames.
        /// </summary>
        private Dictionary<string, List<string>> m_capFWToDevices = new Dictionary<string, List<string>>();
        /// <summary>
        /// Network interface index given by /interface. Program casts it to int for the settings
        /// and matches it against each interface's IPv4 index.
        /// </summary>
        private uint m_interfaceIndex = 0;
        /// <summary>
        /// Parsed from /secure with bool.TryParse, so "true" or "false" is accepted in any letter
        /// case.
        /// </summary>
        private bool m_bSecure = false;

        public bool Secure
        {
            get
            {
                return m_bSecure;
            }
            set
            {
                m_bSecure = value;
            }
        }
        /// <summary>
        /// Returns the dictionary itself, not a copy. The lists inside are the same List objects
        /// and can still be changed by whoever holds them.
        /// </summary>
        public IReadOnlyDictionary<string, List<string>> CapFWFileToDeviceNames
        {
            get
            {
                return m_capFWToDevices;
            }
        }

        /// <summary>
        /// Replaces the whole mapping. A firmware file path repeated across entries has their
        /// device lists merged, each name once, because the path is the dictionary key.
        /// </summary>
        public void SetCapFWFileToDeviceName(IReadOnlyList<KeyValuePair<string, List<string>>> capFWFileToDeviceNames)
        {
            if (capFWFileToDeviceNames == null)
            {
                throw new ArgumentNullException("capFWFileToDeviceNames");
            }
            // Clearing first makes each call a full replacement, so no entry from an earlier call
            // survives.
            m_capFWToDevices.Clear();
            foreach (KeyValuePair<string, List<string>> kvp in capFWFileToDeviceNames)
            {
                if (m_capFWToDevices.ContainsKey(kvp.Key))
                {
                    foreach (string device in kvp.Value)
                    {
                        if (!m_capFWToDevices[kvp.Key].Contains(device))
                        {
                            m_capFWToDevices[kvp.Key].Add(device);
                        }
                    }
                }
                else
                {
                    // The first list seen for a path is stored as is. Merging later entries into
                    // it therefore also adds to that caller-supplied list.
                    m_capFWToDevices.Add(kvp.Key, kvp.Value);
                }
            }
        }
        public uint InterfaceIndex
        {
            get
            {
                return m_interfaceIndex;
            }
            set
            {
                m_interfaceIndex = value;
            }
        }
        /// <summary>
        /// Private so that an instance only ever comes from a successful Parse.
        /// </summary>
        private ConsoleCommandLineOptions()
        {
        }

        /// <summary>
        /// Sets the firmware half of entry index. KeyValuePair is immutable, so when SetDevices
        /// already created the entry with an empty key, the pair is removed and re-added with the
        /// file and the same device list. A second file for the same index is refused with a
        /// message and false, which ends the Parse loop.
        /// </summary>
        private static bool SetCAPFWFile(int index, string capFwFile, ref Dictionary<int, KeyValuePair<string, List<string>>> capFwToDevices)
        {
            bool bRet = true;
            if (!capFwToDevices.ContainsKey(index))
            {
                capFwToDevices.Add(index, new KeyValuePair<string, List<string>>(capFwFile, new List<string>()));
            }
            else if (String.IsNullOrEmpty(capFwToDevices[index].Key))
            {
                List<string> values = capFwToDevices[index].Value;
                capFwToDevices.Remove(index);
                capFwToDevices.Add(index, new KeyValuePair<string, List<string>>(capFwFile, values));
            }
            else
            {
                Console.WriteLine("CapFw file already passed for devices of index {0}", index);
                bRet = false;
            }
            return bRet;
        }

        /// <summary>
        /// Adds the comma-separated names to entry index, creating it with an empty file key when
        /// /devicesN comes before /firmwareN. A name repeated within one entry is added once, and
        /// passing the same index twice merges both lists. allDevices receives each newly added
        /// name; Parse uses it only to check that at least one device was given.
        /// </summary>
        private static bool SetDevices(int index, string inputDevices, ref List<string> allDevices, ref Dictionary<int, KeyValuePair<string, List<string>>> capFwToDevices)
        {
            bool bRet = true;

            if (!capFwToDevices.ContainsKey(index))
            {
                capFwToDevices.Add(index, new KeyValuePair<string, List<string>>(String.Empty, new List<string>()));
            }
            // Only spaces at the ends of the whole value are trimmed. Example: "dev1,,dev2" splits
            // into "dev1", "" and "dev2". The empty middle part fails the check below after dev1
            // was already added, so the method returns false.
            string[] devices = inputDevices.Trim(new char[] { ' ' }).Split(new char[] { ',' });
            foreach (string device in devices)
            {
                if (String.IsNullOrWhiteSpace(device))
                {
                    bRet = false;
                    Console.WriteLine("Please specify a valid set of devices to which the firmware file must be uploaded (index={0}))", index);
                    break;
                }
                if (!capFwToDevices[index].Value.Contains(device))
                {
                    capFwToDevices[index].Value.Add(device);
                    allDevices.Add(device);
                }
            }

            return bRet;
        }

        /// <summary>
        /// Returns null when args are null or empty, when an option is unknown or its value
        /// invalid, when any entry is incomplete or its file missing or unloadable, or when no
        /// device was named. Main prints the usage text in every such case.
        /// </summary>
        public static ConsoleCommandLineOptions Parse(string[] args)
        {
            ConsoleCommandLineOptions options = null;
            var capFwToDevices = new Dictionary<int, KeyValuePair<string, List<string>>>();
            var allDevices = new List<string>();
            bool bRet = true;
            bool bSecure = false;
            uint interfaceIndex = 0;

            if ((null != args) && (args.Length > 0))
            {
                // Every option takes exactly one value, so an odd count cannot form pairs and is
                // rejected before anything is read.
                if (0 == args.Length % 2)
                {
                    // The loop stops at the first pair whose handler returns false, so later pairs
                    // are never examined.
                    for (int i = 0; ((i < args.Length) && bRet); i += 2)
                    {
                        if (args[i].Equals("/d", StringComparison.OrdinalIgnoreCase) ||
                            args[i].Equals("/devices", StringComparison.OrdinalIgnoreCase))
                        {
                            bRet = SetDevices(0, args[i + 1], ref allDevices, ref capFwToDevices);
                        }
                        else if (args[i].StartsWith("/devices", StringComparison.OrdinalIgnoreCase))
                        {
                            // Reached after the exact /d and /devices tests fail. It is tested
                            // before the /d prefix because "/devices1" also starts with "/d", and
                            // its remainder "evices1" would not parse. "/devices0" lands in the
                            // same entry as "/devices". A suffix that is not an integer skips the
                            // pair without changing bRet.
                            int index;
                            if (int.TryParse(args[i].Substring("/devices".Length), out index))
                            {
                                bRet = SetDevices(index, args[i + 1], ref allDevices, ref capFwToDevices);
                            }
                        }
                        else if (args[i].StartsWith("/d", StringComparison.OrdinalIgnoreCase))
                        {
                            int index;
                            if (int.TryParse(args[i].Substring("/d".Length), out index))
                            {
                                bRet = SetDevices(index, args[i + 1], ref allDevices, ref capFwToDevices);
                            }
                        }
                        else if (args[i].Equals("/f", StringComparison.OrdinalIgnoreCase) ||
                                 args[i].Equals("/firmware", StringComparison.OrdinalIgnoreCase))
                        {
                            // The unsuffixed form writes entry 0. For example, "/f a.capfw /d
                            // dev1,dev2" yields the single entry 0 = (a.capfw, [dev1, dev2]).
                            bRet = SetCAPFWFile(0, args[i + 1], ref capFwToDevices);

                        }
                        else if (args[i].StartsWith("/firmware", StringComparison.OrdinalIgnoreCase))
                        {
                            int index;
                            if (int.TryParse(args[i].Substring("/firmware".Length), out index))
                            {
                                bRet = SetCAPFWFile(index, args[i + 1], ref capFwToDevices);
                            }

                        }
                        else if (args[i].StartsWith("/f", StringComparison.OrdinalIgnoreCase))
                        {
                            int index;
                            if (int.TryParse(args[i].Substring("/f".Length), out index))
                            {
                                bRet = SetCAPFWFile(index, args[i + 1], ref capFwToDevices);
                            }

                        }
                        else if (args[i].Equals("/i", StringComparison.OrdinalIgnoreCase) ||
                                 args[i].Equals("/interface", StringComparison.OrdinalIgnoreCase))
                        {
                            // When parsing fails, UInt32.TryParse leaves interfaceIndex at 0 and
                            // the run is rejected. The message refers to the interface list that
                            // PrintUsage prints afterwards.
                            if (!UInt32.TryParse(args[i + 1], out interfaceIndex))
                            {
                                Console.WriteLine("Invalid interface index ({0}), please pass one of the indices printed below", args[i + 1]);
                                bRet = false;
                            }
                        }
                        else if (args[i].Equals("/s", StringComparison.OrdinalIgnoreCase) ||
                                 args[i].Equals("/secure", StringComparison.OrdinalIgnoreCase))
                        {
                            if (!bool.TryParse(args[i + 1], out bSecure))
                            {
                                Console.WriteLine("Invalid secure option ({0}), please use {1} or {2}", args[i + 1], true, false);
                                bRet = false;
                            }
                        }
                        else
                        {
                            Console.WriteLine("Unknown option {0} passed", args[i]);
                            bRet = false;
                        }

                    }
                }
                else
                {
                    Console.WriteLine("The command line parameters that are passed are invalid, please check the usage of the tool");
                    bRet = false;
                }
            }


            // Runs even after an earlier failure, so every incomplete or bad entry gets its own
            // message.
            foreach (var capFwToDevice in capFwToDevices)
            {
                // An entry created by only one of /fN or /dN has either an empty key or an empty
                // device list. Example: "/d1 dev3" without "/f1" leaves entry 1 with an empty key,
                // which fails here.
                if (String.IsNullOrEmpty(capFwToDevice.Value.Key) || (0 == capFwToDevice.Value.Value.Count))
                {
                    Console.WriteLine("Please specify a valid firmware file to be uploaded to the device(s) (index={0})", capFwToDevice.Key);
                    bRet = false;
                }
                else if (!File.Exists(capFwToDevice.Value.Key))
                {
                    Console.WriteLine("Firmware file {0} cannot be found, please specify a proper firmware file (index={1})", capFwToDevice.Value.Key, capFwToDevice.Key);
                    bRet = false;
                }
                else
                {
                    KeyValuePair<string, List<string>> kvp = capFwToDevice.Value;
                    // The image is loaded only to prove that it can be, and is disposed straight
                    // away. A null result is permitted by using, which then skips Dispose.
                    using (var firmwareFile = FirmwareImageFile.Load(kvp.Key, true))
                    {
                        if (null == firmwareFile)
                        {
                            Console.WriteLine("Firmware file {0} cannot be loaded, please specify a proper firmware file (index={1})", capFwToDevice.Value.Key, capFwToDevice.Key);
                            bRet = false;
                        }
                    }
                }
            }

            // Success needs a clean parse and at least one device. The collected entries become
            // the list that SetCapFWFileToDeviceName merges by file path.
            if (bRet && (allDevices.Count > 0))
            {
                options = new ConsoleCommandLineOptions();
                options.SetCapFWFileToDeviceName(new List<KeyValuePair<string, List<string>>>(capFwToDevices.Values));
                options.InterfaceIndex = interfaceIndex;
                options.Secure = bSecure;
            }
            else if (bRet && (0 == allDevices.Count))
            {
                // With null args this prints the message. With an empty array nothing is printed
                // here, and only the usage text from Main follows.
                if ((null == args) || (0 != args.Length))
                {
                    Console.WriteLine("Please specify a valid set of devices to which the firmware file must be uploaded");
                }
            }

            return options;
        }
    }
}
