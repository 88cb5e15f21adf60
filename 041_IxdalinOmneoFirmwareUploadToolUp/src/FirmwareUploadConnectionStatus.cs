/*
 * Lists the outcomes of connecting to a device for a firmware upload.
 */
namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    public enum FirmwareUploadConnectionStatus
    {
        None,
        Lost,
        PartiallyDiscovered,
        FailedToConnect,
        FailedToRetrieveInformation,
        Failsafe
    }
}
