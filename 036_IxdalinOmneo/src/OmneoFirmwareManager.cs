/*
 * Declares an abstract base over OcaFirmwareManager; the protected constructor lets only
 * subclasses create instances.
 */
using System;
using System.CodeDom.Compiler;
using System.Runtime.CompilerServices;

#region Visual C++ Type Mapping

namespace Ixdalin.Omneo {
    public abstract class OmneoFirmwareManager : Oca.Occ.ControlClasses.Managers.OcaFirmwareManager {

        protected OmneoFirmwareManager () {
        }
    }
}

#endregion
