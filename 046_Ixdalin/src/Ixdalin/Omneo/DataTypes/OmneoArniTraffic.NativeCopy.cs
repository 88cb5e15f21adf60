namespace Ixdalin.Omneo.DataTypes
{
    /// <summary>
    /// The members of OmneoArniTraffic that no copy holds.
    /// </summary>
    public sealed partial class OmneoArniTraffic
    {
        /// <summary>
        /// Wraps a copy of a native traffic record, so this object owns its own native storage.
        /// </summary>
        private unsafe OmneoArniTraffic(global::Natives.OmneoArniTraffic* value)
        {
            m_native = global::Module1.ConstructArniTraffic((global::Natives.OmneoArniTraffic*)global::Module1.@new(20u), value->m_rxTraffic, value->m_rxErrors, value->m_txTraffic, value->m_txErrors);
        }

        ~OmneoArniTraffic()
        {
            Dispose(false);
        }

        private unsafe void ReleaseNative()
        {
            if (m_native != null)
            {
                global::Module1.delete(m_native);
                m_native = null;
            }
        }
    }
}
