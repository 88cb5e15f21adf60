/*
 * Adapts the OCA firmware manager proxy, passing the session ID it is given straight to the base
 * constructor and adding no state.
 */
using System;
using System.CodeDom.Compiler;
using System.Runtime.CompilerServices;
using Oca.Occ.DataTypes.Framework;

#region Visual C++ Type Mapping

namespace Ixdalin.Omneo {
    public class OmneoFirmwareManagerProxy : Oca.Occ.Proxies.Managers.OcaFirmwareManagerProxy {

        public OmneoFirmwareManagerProxy(OcaSessionID sessionID)
            :base(sessionID) {
        }
    }
}

#endregion
