/*
 * An OCA agent proxy sends diagnostics clear commands for heap statistics, stack statistics and
 * performance indicators. Each clear operation comes as a pair: a call without arguments and an
 * End call that takes a handle. Both calls pass only the session ID, narrowed to ushort, to
 * NativeModule and cast the native result to OcaStatus.
 */
namespace Ixdalin.Omneo.Diagnostics
{
    using Oca;
    using Oca.Occ;
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Framework;
    using Ixdalin.Omneo.DataTypes.Diagnostics;

    using Oca.Occ.Proxies.Agents;

    public class OmneoDiagnosticsProxy : OcaAgentProxy
    {
        /// <summary>
        /// The session and target object number are passed unchanged to the base proxy.
        /// </summary>
        public OmneoDiagnosticsProxy(OcaSessionID sessionID, OcaONo targetONo)
            : base(sessionID, targetONo)
        {
        }

        public OcaStatus ClearHeapStatistics()
        {
            // The session ID is narrowed to ushort for the native call, and the native result is
            // returned as OcaStatus.
            return (OcaStatus)NativeModule.OmneoDiagnosticsClearHeapStatistics((ushort)this.SessionID);
        }

        public OcaStatus EndClearHeapStatistics(OcaUint32 handle)
        {
            // Passes the caller's handle as a raw uint together with the session ID.
            return (OcaStatus)NativeModule.OmneoDiagnosticsEndClearHeapStatistics((ushort)this.SessionID, (uint)handle);
        }

        public OcaStatus ClearStackStatistics()
        {
            return (OcaStatus)NativeModule.OmneoDiagnosticsClearStackStatistics((ushort)this.SessionID);
        }

        public OcaStatus EndClearStackStatistics(OcaUint32 handle)
        {
            return (OcaStatus)NativeModule.OmneoDiagnosticsEndClearStackStatistics((ushort)this.SessionID, (uint)handle);
        }

        public OcaStatus ClearPerformanceIndicators()
        {
            return (OcaStatus)NativeModule.OmneoDiagnosticsClearPerformanceIndicators((ushort)this.SessionID);
        }

        public OcaStatus EndClearPerformanceIndicators(OcaUint32 handle)
        {
            return (OcaStatus)NativeModule.OmneoDiagnosticsEndClearPerformanceIndicators((ushort)this.SessionID, (uint)handle);
        }
    }
}
