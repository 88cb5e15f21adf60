/*
 * Lists the stages an upload passes through, from idle to finished or failed.
 */
namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    public enum FirmwareUploadStatus
    {
        Idle,
        Waiting,
        Active,
        Finished,
        Failed
    }
}
