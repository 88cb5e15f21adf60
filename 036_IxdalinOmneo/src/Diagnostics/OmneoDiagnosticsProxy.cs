/*
 * Exposes diagnostics commands on an OCA agent proxy. Each command forwards the proxy's SessionID
 * to a Module1 call and turns the result into an OcaStatus. Clearing heap statistics, stack
 * statistics and performance indicators each comes as a pair: a start call and an End call that
 * takes an OcaUint32 handle.
 */
using System;
using System.CodeDom.Compiler;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;

#region Visual C++ Type Mapping

namespace Ixdalin.Omneo.Diagnostics {
    public class OmneoDiagnosticsProxy : Oca.Occ.Proxies.Agents.OcaAgentProxy {

        public Oca.Occ.DataTypes.Framework.OcaStatus ClearHeapStatistics() {

            // SessionID is narrowed to ushort and the native result to byte, so a status code
            // keeps only its low eight bits.
            return (Oca.Occ.DataTypes.Framework.OcaStatus) (byte) Module1.oat((ushort) SessionID);
        }

        public Oca.Occ.DataTypes.Framework.OcaStatus EndClearHeapStatistics(Oca.Occ.DataTypes.OcaUint32 handle) {

            // The handle is passed to native code as a uint.
            return (Oca.Occ.DataTypes.Framework.OcaStatus) (byte) Module1.oav((ushort) SessionID, (uint) handle);
        }

        public Oca.Occ.DataTypes.Framework.OcaStatus ClearStackStatistics() {

            return (Oca.Occ.DataTypes.Framework.OcaStatus) (byte) Module1.oaz((ushort) SessionID);
        }

        public Oca.Occ.DataTypes.Framework.OcaStatus EndClearStackStatistics(Oca.Occ.DataTypes.OcaUint32 handle) {

            return (Oca.Occ.DataTypes.Framework.OcaStatus) (byte) Module1.obb((ushort) SessionID, (uint) handle);
        }

        public Oca.Occ.DataTypes.Framework.OcaStatus ClearPerformanceIndicators() {

            return (Oca.Occ.DataTypes.Framework.OcaStatus) (byte) Module1.oby((ushort) SessionID);
        }

        public Oca.Occ.DataTypes.Framework.OcaStatus EndClearPerformanceIndicators(Oca.Occ.DataTypes.OcaUint32 handle) {

            return (Oca.Occ.DataTypes.Framework.OcaStatus) (byte) Module1.oca((ushort) SessionID, (uint) handle);
        }
    }
}

#endregion
