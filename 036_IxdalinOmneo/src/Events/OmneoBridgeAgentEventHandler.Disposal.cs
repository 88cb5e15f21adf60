namespace Ixdalin.Omneo.Events
{
    /// <summary>
    /// The members of OmneoBridgeAgentEventHandler that no copy holds.
    /// </summary>
    public partial class OmneoBridgeAgentEventHandler
    {
        private bool m_bDisposed;

        /// <summary>
        /// Releases the native part of the handler; this handler holds none.
        /// </summary>
        private void NativeDispose()
        {
        }
    }
}
