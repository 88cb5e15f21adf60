using System;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;

using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.ControlClasses.Framework;
using Oca.Occ.ControlClasses.Agents;
using System.Security.Permissions;

using Ixdalin.Omneo.DataTypes.Network;
using Oca.Occ.ControlClasses.Network;

namespace Ixdalin.Omneo.Diagnostics
{
    /// <summary>
    /// Process-wide singleton wrapper around the native diagnostics agent.
    /// </summary>
    public class OmneoDiagnostics : Oca.Occ.ControlClasses.Agents.OcaAgent, IDisposable
    {
        /// <summary>
        /// Cleared on managed dispose so that Instance can create a fresh wrapper.
        /// </summary>
        private static OmneoDiagnostics s_singleton;

        private static readonly object s_singletonLock = new object();

        static OmneoDiagnostics()
        {
          s_singleton = null;
        }

        public static OcaONo ObjectNumber
        {
            get { return (OcaONo)Module1.OmneoDiagnosticsObjectNumber; }
        }

        /// <summary>
        /// Lazy creation is guarded by a lock so that only one instance is created.
        /// </summary>
        public static OmneoDiagnostics Instance
        {
            get
            {
                lock ( s_singletonLock )
                {
                    if ( null == s_singleton ) // Singleton not exist yet
                    {
                        s_singleton = new OmneoDiagnostics();
                    }
                    return s_singleton;
                }
            }
        }

        private void DisposeInternal() 
        {
          if(!m_bDisposed) 
          {
            // The singleton is dropped before native release, so Instance never returns a disposed
            // object.
            s_singleton = null;
            NativeDispose();
            // We don't need to do any managed object deallocation here.
          }

          m_bDisposed = true;
        }

        /// <summary>
        /// The wrapper is kept reachable until the native call returns.
        /// </summary>
        public unsafe OcaBoolean Initialize() {
          var returnValue = Module1.OmneoDiagnosticsInitialize((global::Natives.OmneoDiagnostics*)Native);
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (OcaBoolean)returnValue; 
        }

        public unsafe OcaBoolean Shutdown() {
          var returnValue = Module1.OmneoDiagnosticsShutdown((global::Natives.OmneoDiagnostics*)Native);
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (OcaBoolean)returnValue; 
        }

        /// <summary>
        /// Each Clear method returns the native status converted to OcaStatus, so the caller must
        /// check the result.
        /// </summary>
        public unsafe Oca.Occ.DataTypes.Framework.OcaStatus ClearHeapStatistics()
        {
          var returnValue = Module1.OmneoDiagnosticsClearHeapStatistics((global::Natives.OmneoDiagnostics*)Native);
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (Oca.Occ.DataTypes.Framework.OcaStatus)returnValue;
        }

        public unsafe Oca.Occ.DataTypes.Framework.OcaStatus ClearStackStatistics()
        {
          var returnValue = Module1.OmneoDiagnosticsClearStackStatistics((global::Natives.OmneoDiagnostics*)Native);
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (Oca.Occ.DataTypes.Framework.OcaStatus)returnValue;
        }

        public unsafe Oca.Occ.DataTypes.Framework.OcaStatus ClearPerformanceIndicators()
        {
          var returnValue = Module1.OmneoDiagnosticsClearPerformanceIndicators((global::Natives.OmneoDiagnostics*)Native);
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (Oca.Occ.DataTypes.Framework.OcaStatus)returnValue;
        }




        private bool m_bDisposed;

        protected OmneoDiagnostics()
        {
          m_bDisposed = false;
        }
        private void NativeDispose()
        {
          Module1.OmneoDiagnosticsNativeDispose();
        }

        /// <summary>
        /// Corrupted-state exceptions from native teardown still let the finally block run.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose( [MarshalAs(UnmanagedType.U1)] bool disposing)
        {
          if (disposing)
            DisposeInternal();
          else
          {
            try
            {
               NativeDispose();
               // We don't need to do any managed object deallocation here.
            }
            finally
            {
              // The base finalizer runs after this one on its own (C# chains finalizers).
            }
          }
        }
        /// <summary>
        /// Sealed, so subclasses cannot reorder disposal and finalizer suppression.
        /// </summary>
        sealed public override void Dispose()
        {
          Dispose(true);
          // Suppressing finalization prevents a second native release.
          GC.SuppressFinalize(this);
        }
    }
}
