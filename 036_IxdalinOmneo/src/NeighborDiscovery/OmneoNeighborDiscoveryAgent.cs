/*
 * Wraps a 192-byte native neighbor discovery agent behind the agent base type. The public
 * constructor allocates the block, constructs the agent in place with an object number and a
 * lockable flag, and frees the block only if construction throws. Initialize and Shutdown forward
 * to the native agent. Disposal releases it through NativeDispose, with m_bDisposed making a
 * second explicit Dispose do nothing.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;

using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.ControlClasses.Framework;
using Oca.Occ.ControlClasses.Agents;
using System.Security.Permissions;


namespace Ixdalin.Omneo.NeighborDiscovery
{
    public partial class OmneoNeighborDiscoveryAgent : Oca.Occ.ControlClasses.Agents.OcaAgent, IDisposable
    {
        /// <summary>
        /// Creates a wrapper with no native agent; m_native stays null.
        /// </summary>
        protected unsafe OmneoNeighborDiscoveryAgent()
        {
          m_bDisposed = false;
          m_native = null;
        }

        public unsafe OmneoNeighborDiscoveryAgent(OcaONo objectNumber, OcaBoolean lockable)
        {
          m_bDisposed = false;
          m_native = null;
          var nativeReturn = (global::Natives.OmneoNeighborDiscoveryAgent*)Module1.@new(192ul);
          var safeReturn = false;
          global::Natives.OmneoNeighborDiscoveryAgent* cppReturn;
          try
          {
            if (null != nativeReturn)
            {
              // objectNumber and lockable are converted to the UInt32 and bool that the native
              // construct call takes.
              cppReturn = Module1.OmneoNeighborDiscoveryAgentConstruct(nativeReturn, (UInt32)objectNumber, (bool)lockable);
              safeReturn = true;
            }
            else
            {
              cppReturn = null;
              safeReturn = true;
            }
          }
          finally
          {
            // Reached with safeReturn false only if the construct call threw; the raw block is
            // then given back to delete with the size it was allocated with.
            if (!safeReturn)
            {
              Module1.delete((void*)nativeReturn, 192ul);
            }
          }
          m_native = cppReturn;
        }

        private void DisposeInternal() 
        {
          // The flag ensures that repeated Dispose calls release the native agent only once.
          if(!m_bDisposed) 
          {
            NativeDispose();
            // We don't need to do any managed object deallocation here.
          }

          m_bDisposed = true;
        }

        public unsafe OcaBoolean Initialize() {
          var returnValue = Module1.OmneoNeighborDiscoveryAgentInitialize((global::Natives.OmneoNeighborDiscoveryAgent*)Native);
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (OcaBoolean)returnValue; 
        }

        public unsafe OcaBoolean Shutdown() {
          var returnValue = Module1.OmneoNeighborDiscoveryAgentShutdown((global::Natives.OmneoNeighborDiscoveryAgent*)Native);
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (OcaBoolean)returnValue; 
        }






        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose( [MarshalAs(UnmanagedType.U1)] bool disposing)
        {
          if (disposing)
            DisposeInternal();
          else
          {
            try
            {
               // The finalizer path calls NativeDispose directly, without checking m_bDisposed.
               NativeDispose();
               // We don't need to do any managed object deallocation here.
            }
            finally
            {
              // The base finalizer runs after this one on its own (C# chains finalizers).
            }
          }
        }
        sealed public override void Dispose()
        {
          Dispose(true);
          // The native agent was already released by Dispose(true), so finalization is suppressed
          // to keep Dispose(false) from releasing it again.
          GC.SuppressFinalize(this);
        }
    }
}
