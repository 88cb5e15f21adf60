/*
 * Lists named device states; Invalid comes first, so it is the enum's default value.
 */
namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
    public enum FailsafeDeviceStatus
    {
		Invalid,
		Idle,
		Recovering,
		Flashing,
		Error
	}
}
