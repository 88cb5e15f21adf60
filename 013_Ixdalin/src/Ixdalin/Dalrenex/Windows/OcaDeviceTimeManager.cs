using System;
using System.Runtime.ExceptionServices;
using System.Security.Permissions;

using Oca.Occ.DataTypes;
using Oca.Occ.ControlClasses;
using Oca.Occ.ControlClasses.Managers;
using ocaapplicationinterface.internalinterface;
using omnideviceinterface.omnihostinterface;

namespace Ixdalin.Dalrenex.Windows
{
    /// <summary>
    /// This represents the OCADEVICE_TIME_MANAGER class from the OCA specification.
    /// It is a singleton.
    /// </summary>
    public class OcaDeviceTimeManager : Oca.Occ.ControlClasses.Managers.OcaDeviceTimeManager, IDisposable
    {
        /// <summary>
        /// The singleton for this class.
        /// </summary>
        public static OcaDeviceTimeManager Instance
        {
            get
            {
                // Lazy creation with no lock; concurrent first calls may each construct an
                // instance.
                if (null == m_singleton)
                {
                    m_singleton = new OcaDeviceTimeManager();
                }
                return m_singleton;
            }
        }

        /// <summary>
        /// Releases the singleton and destroys the manager once.
        /// </summary>
        private void DisposeEx()
        {
            // The guard makes repeated disposal release the singleton and call DestroyDeviceTimeInterface only once.
            if (!m_bDisposed)
            {
                // Once cleared, the next Instance call creates a new manager.
                m_singleton = null;
                DestroyEx();
            }
            m_bDisposed = true;
        }

        private void DestroyEx()
        {
            Module1.DestroyDeviceTimeInterface();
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
                // This path skips the once-only guard and leaves the singleton reference set.
                DestroyEx();
            }
        }

        /// <summary>
        /// The protected constructor.  It is only called by the Instance property.
        /// </summary>
        /// 
        /// <remarks>
        /// NOTE: THIS CLASS IS GENERATED DO NOT MODIFY
        /// </remarks>
        protected OcaDeviceTimeManager() : base()
        {
            m_bDisposed = false;
        }
    
        /// <summary>
        /// Disconnect and destroy the class.
        /// </summary>
        /// 
        /// <remarks>
        /// NOTE: THIS CLASS IS GENERATED DO NOT MODIFY
        /// </remarks>
        public override sealed void Dispose()
        {
            Dispose(true);
            // Cleanup has already run, so finalization is suppressed.
            GC.SuppressFinalize(this);
        }

        // this is the singleton
        private static OcaDeviceTimeManager m_singleton = null;

    }
}
