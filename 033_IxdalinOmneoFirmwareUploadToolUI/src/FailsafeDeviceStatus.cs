/*
 * Declares three status values that a device can take.
 */
namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
    public enum FailsafeDeviceStatus
    {
        /// <summary>
        /// Being first, this is zero and the enum's default.
        /// </summary>
        Invalid,
        Idle,
        Recovering,       
    }
}
