namespace Ixdalin.Omneo.HostInterface.Interfaces
{
    /// <summary>
    /// Omneo service browser: the constructor and release that no copy holds
    /// </summary>
    public partial class OmneoServiceBrowser
    {
        /// <summary>
        /// Wraps a native browser handed out by the host; the browser gives it back when disposed.
        /// </summary>
        internal unsafe OmneoServiceBrowser(IOcp1ServiceBrowser* native)
        {
            this.m_bDisposed = false;
            this.m_native = native;
        }

        /// <summary>
        /// The flag makes a repeated Dispose give the native browser back only once.
        /// </summary>
        private void DisposeCore()
        {
            if (!this.m_bDisposed)
            {
                this.ReleaseNative();
            }
            this.m_bDisposed = true;
        }
    }
}
