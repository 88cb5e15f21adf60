using System;
using System.Runtime.ExceptionServices;
using System.Security.Permissions;

using Oca.Occ.DataTypes;
using Oca.Occ.ControlClasses;
using Oca.Occ.ControlClasses.Managers;
using omnideviceinterface.omnihostinterface;

namespace Ixdalin.Dalrenex.Windows
{
    /// <summary>
    /// This represents the OCAFIRMWARE_MANAGER class from the OCA specification.
    /// It is a singleton.
    /// </summary>
    /// 
    /// <remarks>
    /// NOTE: this class is generated. DO NOT MODIFY.
    /// </remarks>
    public class OcaFirmwareManager : Oca.Occ.ControlClasses.Managers.OcaFirmwareManager, IDisposable
    {
        /// <summary>
        /// This is the protected constructor.  It is only called by the Instance property.
        /// </summary>
        /// 
        /// <remarks>
        /// NOTE: THIS CLASS IS GENERATED DO NOT MODIFY
        /// </remarks>
        protected OcaFirmwareManager() : base()
        {
            m_bDisposed = false;
        }

        /// <summary>
        /// The singleton for this class.
        /// </summary>
        /// 
        /// <remarks>
        /// NOTE: THIS CLASS IS GENERATED DO NOT MODIFY
        /// </remarks>
        public static OcaFirmwareManager Instance
        {
            get
            {
                // Lazy creation with no lock, so two threads arriving together may each build an
                // instance.
                if (null == m_singleton)
                {
                    m_singleton = new OcaFirmwareManager();
                }
                return m_singleton;
            }
        }

        /// <summary>
        /// Releases the singleton and destroys the manager once.
        /// </summary>
        private void DisposeEx()
        {
            // The guard makes repeated Dispose calls clear the singleton and call the destroy
            // routine only once.
            if (!m_bDisposed)
            {
                // Clearing the static first lets Instance build a new manager after this one is
                // released.
                m_singleton = null;
                DestroyEx();
            }
            m_bDisposed = true;
        }

        private void DestroyEx()
        {
            // Destroy work shared by explicit disposal and the non-disposing path.
            Module1.DestroyFirmwareManagerInterface();
        }

        /// <summary>
        /// This will destroy the manager.
        /// 
        /// You can no longer send messages after this routine has been called.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                DisposeEx();
            }
            else
            {
                // Without disposing, the singleton reference and disposed flag stay untouched and
                // only the destroy routine runs, with no once-only guard.
                DestroyEx();
            }
        }

        /// <summary>
        /// Disconnect and destroy the class.
        /// </summary>
        /// 
        /// <remarks>
        /// NOTE: THIS CLASS IS GENERATED DO NOT MODIFY
        /// </remarks>
        public sealed override void Dispose()
        {
            Dispose(true);
            // Cleanup has already run, so finalization is suppressed.
            GC.SuppressFinalize(this);
        }

        // this is the singleton
        private static OcaFirmwareManager m_singleton = null;
    }
}
