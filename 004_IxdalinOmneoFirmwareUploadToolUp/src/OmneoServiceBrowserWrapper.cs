using Ixdalin.CAP.OCP.IBonjourServices;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// A wrapper for the service browser for interface mismatch reasolving
    /// </summary>
    internal sealed class OmneoServiceBrowserWrapper : IServiceBrowser
    {
        /// <summary>
        /// The service browser
        /// </summary>
        private OmneoServiceBrowser m_serviceBrowser;

        /// <summary>
        /// Initializes a new instance of the OmneoServiceBrowserWrapper class.
        /// </summary>
        /// <param name="serviceBrowser">The service browser</param>
        public OmneoServiceBrowserWrapper(OmneoServiceBrowser serviceBrowser)
        {
            // The wrapper keeps the same browser for its whole life; Teardown and the reconfirm
            // paths reach it through the OmneoServiceBrowser property.
            m_serviceBrowser = serviceBrowser;
        }

        /// <summary>
        /// Reconfirms the service
        /// </summary>
        /// <param name="serviceName">The service name</param>
        /// <param name="interfaceIndex">The interface index</param>
        /// <param name="domain">The domain</param>
        /// <returns>True if successful, false otherwise</returns>
        public bool ReconfirmService(string serviceName, uint interfaceIndex, string domain)
        {

            // Only the service name is forwarded; the interface index and domain are ignored
            // because the wrapped browser already holds the ones given to its Browse call.
            return m_serviceBrowser.ReconfirmService(serviceName);

        }

        /// <summary>
        /// Gets the service browser
        /// </summary>
        public OmneoServiceBrowser OmneoServiceBrowser
        {
            // Callers unwrap through this to subscribe, unsubscribe, terminate and dispose, since
            // the IServiceBrowser interface exposes none of those.
            get
            {
                return m_serviceBrowser;
            }
        }
    }
}
