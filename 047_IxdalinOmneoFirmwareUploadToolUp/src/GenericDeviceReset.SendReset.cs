using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.Proxies.Managers;
using Oca.Ocf;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.DeviceReset
{
    /// <summary>
    /// The reset step of GenericDeviceReset, which no part holds (written from the steps around it).
    /// </summary>
    public partial class GenericDeviceReset
    {
        /// <summary>
        /// Sends the reset over the session Connect opened and closes that session; the device is then awaited by
        /// WaitForResetFinished. A refused reset ends the run as failed.
        /// </summary>
        private void SendReset()
        {
            m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(m_ocaSessionID);
            OcaStatus status = m_ocaDeviceManagerProxy.Reset();
            m_ocaDeviceManagerProxy.Dispose();
            m_ocaDeviceManagerProxy = null;

            OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
            m_ocaSessionID = OcaSessionID.Invalid;

            if (OcaStatus.OK == status)
            {
                OcfHostInterface.LogInfo("Reset sent to {0}:{1}", HostOrIpAddress, Port);
                m_uploadState = UploadState.WaitingForResetFinished;
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;

                OcfHostInterface.LogError("Could not reset {0}:{1} ({2})", HostOrIpAddress, Port, status);
            }
        }
    }
}
