// Stand-in for an OMNEO device (stubs/Devices): the operating system component packages installed on the
// device (name -> RPM version "epoch:version-release"), which the OMNEO firmware manager reports.
using System;
using System.Collections.Generic;

namespace Stubs.Devices
{
    public sealed partial class StandInDevice
    {
        private readonly Dictionary<string, string> m_packages = new Dictionary<string, string>(StringComparer.Ordinal);

        /// <summary>Installed version of an OS component package; null if it is not installed.</summary>
        public string GetPackageVersion(string packageName)
        {
            lock (m_packages)
            {
                string version;
                return packageName != null && m_packages.TryGetValue(packageName, out version) ? version : null;
            }
        }

        /// <summary>Installs (or updates) an OS component package.</summary>
        public void SetPackageVersion(string packageName, string version)
        {
            lock (m_packages)
            {
                m_packages[packageName] = version;
            }
        }
    }
}
