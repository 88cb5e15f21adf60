using Ixdalin.Omneo.FirmwareImageHandling;
using Oca.Occ.DataTypes.Framework;
using System.Collections.ObjectModel;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Firmware Upload Manager interface used for the plugin
    /// </summary>
    public interface IFirmwareUploadFirmwareInformation
    {
        /// <summary>
        /// Set the current firmware information from the plugin
        /// </summary>
        /// <param name="header">file header</param>
        /// <param name="componentHeader">component header</param>
        /// <param name="currentVersion">the current firmware version from the device</param>
        void SetFirmwareUploadFirmwareInformation(IFirmwareImageFileHeader header, IFirmwareImageHeader componentHeader, ReadOnlyDictionary<uint, ReadOnlyCollection<OcaVersion>> currentVersion);
    }
}
