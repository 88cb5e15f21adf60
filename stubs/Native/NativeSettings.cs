// Stand-in for the constants the native halves of the C++/CLI parts held (PSK identity and key, registration
// domains and types, ARNI domain names, device list): read from stubs/Native/NativeSettings.xml, one file for all.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml.Linq;

namespace Stubs.Native
{
    public static class NativeSettings
    {
        private static readonly object s_lock = new object();
        private static Dictionary<string, string> s_values;
        private static string s_path;

        /// <summary>Full path of the settings file (NATIVE_SETTINGS, else NativeSettings.xml beside this assembly).</summary>
        public static string FilePath
        {
            get
            {
                string env = Environment.GetEnvironmentVariable("NATIVE_SETTINGS");
                if (!string.IsNullOrEmpty(env)) return Path.GetFullPath(env);
                // CodeBase: the folder the assembly was loaded from, also when a test runner shadow-copies it.
                return s_path ?? Path.Combine(Path.GetDirectoryName(new Uri(typeof(NativeSettings).Assembly.CodeBase).LocalPath), "NativeSettings.xml");
            }
            set
            {
                lock (s_lock) { s_path = value; s_values = null; }
            }
        }

        public static string Get(string key)
        {
            string env = Environment.GetEnvironmentVariable("NATIVE_" + key.Replace('.', '_'));
            if (env != null) return env;
            lock (s_lock)
            {
                if (s_values == null)
                {
                    s_values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    foreach (XElement add in XDocument.Load(FilePath).Root.Elements("add"))
                    {
                        s_values[(string)add.Attribute("key")] = (string)add.Attribute("value");
                    }
                }
                string value;
                if (!s_values.TryGetValue(key, out value))
                {
                    throw new KeyNotFoundException("Setting '" + key + "' is missing in " + FilePath);
                }
                return value;
            }
        }

        /// <summary>A setting holding a file path, relative to the settings file.</summary>
        public static string GetPath(string key)
        {
            return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(FilePath), Get(key)));
        }

        /// <summary>A setting holding bytes as hex digits.</summary>
        public static byte[] GetBytes(string key)
        {
            string hex = Get(key).Replace(" ", string.Empty);
            byte[] bytes = new byte[hex.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
            {
                bytes[i] = byte.Parse(hex.Substring(2 * i, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
            }
            return bytes;
        }
    }
}
