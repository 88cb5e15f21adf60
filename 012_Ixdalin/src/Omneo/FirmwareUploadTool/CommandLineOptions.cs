/*
 * Saves a set of tool options (advanced mode flag, PSK identity, device names and model IDs) to an
 * XML file with XmlSerializer and reads them back. Store writes the current instance, and the
 * static Load builds a new instance from a file. Both methods close their stream in a finally
 * block. They report the exceptions they catch through their return value instead of throwing.
 */
using System;
using System.IO;
using System.Xml.XPath;
using System.Xml.Serialization;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;

namespace Ixdalin.Omneo.FirmwareUploadTool
{
    /// <summary>
    /// Command line options that can be stored to and loaded from an XML file
    /// </summary>
    public class CommandLineOptions
    {
        private bool m_bAdvancedMode;
        private string m_pskIdentity;
        private string[] m_deviceNames;
        private UInt64[] m_modelIds;

        /// <summary>
        /// XmlSerializer needs this public parameterless constructor to create the instance that
        /// Load returns.
        /// </summary>
        public CommandLineOptions()
        {
        }

        public bool AdvancedMode
        {
            get { return m_bAdvancedMode; }
            set { m_bAdvancedMode = value; }
        }

        public string PskIdentity
        {
            get { return m_pskIdentity; }
            set { m_pskIdentity = value; }
        }

        public string[] DeviceNames
        {
            get { return m_deviceNames; }
            set { m_deviceNames = value; }
        }

        public UInt64[] ModelIds
        {
            get { return m_modelIds; }
            set { m_modelIds = value; }
        }

        /// <summary>
        /// Returns true only once Serialize has finished. An empty or null name returns false.
        /// SecurityException is swallowed, but any other exception from opening or writing reaches
        /// the caller.
        /// </summary>
        public bool Store(string fileName)
        {
            bool retVal = false;

            if (!String.IsNullOrEmpty(fileName))
            {
                FileStream fs = null;

                try
                {
                    // FileMode.Create overwrites any existing file with the same name.
                    fs = new FileStream(fileName, FileMode.Create);
                    XmlSerializer ser = new XmlSerializer(typeof(CommandLineOptions));
                    ser.Serialize(fs, this);
                    retVal = true;
                }
                catch (System.Security.SecurityException)
                {
                }
                finally
                {
                    // fs stays null when the FileStream constructor threw, so Close is called only
                    // on a stream that was opened.
                    if (fs != null)
                    {
                        fs.Close();
                    }
                }
            }

            return retVal;
        }


        /// <summary>
        /// Returns null for an empty name, a missing file or any caught exception. XmlSerializer
        /// raises InvalidOperationException for malformed XML.
        /// </summary>
        public static CommandLineOptions Load(string fileName)
        {
            CommandLineOptions retVal = null;

            // Even after this check, the file can vanish before it is opened, which is why
            // FileNotFoundException is still caught.
            if (!String.IsNullOrEmpty(fileName) && File.Exists(fileName))
            {
                FileStream fs = null;

                try
                {
                    fs = new FileStream(fileName, FileMode.Open, FileAccess.Read);
                    XmlSerializer ser = new XmlSerializer(typeof(CommandLineOptions));
                    retVal = (CommandLineOptions)ser.Deserialize(fs);
                }
                catch (FileNotFoundException)
                {
                }
                catch (DirectoryNotFoundException)
                {
                }
                catch (PathTooLongException)
                {
                }
                catch (ArgumentException)
                {
                }
                catch (System.Security.SecurityException)
                {
                }
                catch (UnauthorizedAccessException)
                {
                }
                catch (IOException)
                {
                }
                catch (InvalidOperationException)
                {
                }
                finally
                {
                    if (fs != null)
                    {
                        fs.Close();
                    }
                }
            }

            return retVal;
        }
    }
}
