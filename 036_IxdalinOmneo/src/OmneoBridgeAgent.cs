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


namespace Ixdalin.Omneo
{
    /// <summary>
    /// Process-wide singleton wrapper around the native bridge agent.
    /// </summary>
    public class OmneoBridgeAgent : Oca.Occ.ControlClasses.Agents.OcaAgent, IDisposable
    {
        /// <summary>
        /// Lazily created by Instance and cleared on managed dispose, so a later Instance call
        /// builds a new wrapper.
        /// </summary>
        private static OmneoBridgeAgent s_singleton;
        private static readonly object s_singletonLock = new object();

        static OmneoBridgeAgent()
        {
          s_singleton = null;
        }

        public unsafe OcaBoolean Initialize()
        {
          // The native pointer is read from Native and passed in; the wrapper must not be
          // collected while the call runs.
          var returnValue = Module1.OmneoBridgeAgentInitialize((global::Natives.OmneoBridgeAgent*)Native);
          // Without this, the GC could finalize the wrapper and free the native object while the
          // call is still running.
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (OcaBoolean)returnValue;
        }

        public unsafe OcaBoolean Shutdown()
        {
          var returnValue = Module1.OmneoBridgeAgentShutdown((global::Natives.OmneoBridgeAgent*)Native);
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (OcaBoolean)returnValue;
        }

        public static OcaONo ObjectNumber
        {
            get { return (OcaONo)Module1.OmneoBridgeAgentObjectNumber; }
        }

        /// <summary>
        /// Creation is locked, so two threads reading Instance for the first time at once share
        /// one wrapper.
        /// </summary>
        public static OmneoBridgeAgent Instance
        {
            get
            {
                lock( s_singletonLock )
                {
                    if( null == s_singleton ) // Singleton not exist yet
                    {
                        s_singleton = new OmneoBridgeAgent();
                    }
                    return s_singleton;
                }
            }
        }

        private void DisposeInternal() 
        {
          if(!m_bDisposed) 
          {
            // The singleton is cleared before native release, so Instance never hands out a
            // disposed wrapper.
            s_singleton = null;
            NativeDispose();
            // We don't need to do any managed object deallocation here.
          }

          m_bDisposed = true;
        }



        private bool m_bDisposed;

        protected OmneoBridgeAgent()
        {
          m_bDisposed = false;
        }
        private void NativeDispose()
        {
          Module1.OmneoBridgeAgentNativeDispose();
        }

        /// <summary>
        /// Corrupted-state exceptions from native teardown are allowed to reach the finally block.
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
        /// Dispose is sealed so the dispose-then-suppress order cannot be changed by subclasses.
        /// </summary>
        sealed public override void Dispose()
        {
          Dispose(true);
          // Finalization is suppressed after disposal so native release does not run a second
          // time.
          GC.SuppressFinalize(this);
        }
    }
}
