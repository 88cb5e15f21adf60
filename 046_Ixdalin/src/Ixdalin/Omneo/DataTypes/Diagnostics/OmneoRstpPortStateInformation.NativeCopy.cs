namespace Ixdalin.Omneo.DataTypes.Diagnostics
{
    /// <summary>
    /// RSTP port state (no copy lists its members; the native value passes through)
    /// </summary>
    public enum OmneoRstpPortState : byte
    {
    }

    /// <summary>
    /// RSTP port role (no copy lists its members; the native value passes through)
    /// </summary>
    public enum OmneoRstpPortRole : byte
    {
    }

    /// <summary>
    /// The members of OmneoRstpPortStateInformation that no copy holds.
    /// </summary>
    public sealed partial class OmneoRstpPortStateInformation
    {
        /// <summary>
        /// Wraps a copy of a native port state record, so this object owns its own native storage.
        /// </summary>
        private unsafe OmneoRstpPortStateInformation(global::Natives.OmneoRstpPortStateInformation* value)
        {
            m_native = NativeModule.ConstructOmneoRstpPortStateInformation((global::Natives.OmneoRstpPortStateInformation*)NativeModule.@new(28u), value->m_linkUp, value->m_priority, value->m_state, value->m_portPathCost, value->m_portRole, value->m_secsSinceLastChange);
        }

        ~OmneoRstpPortStateInformation()
        {
            Dispose(false);
        }

        private unsafe void ReleaseNative()
        {
            if (m_native != null)
            {
                NativeModule.delete(m_native);
                m_native = null;
            }
        }
    }
}
