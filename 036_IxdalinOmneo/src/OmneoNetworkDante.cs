using System;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;

using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.ControlClasses.Network;
using Oca.Occ.ControlClasses.Agents;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Transport;
using Oca.Occ.DataTypes.Worker;
using System.Security.Permissions;

using Ixdalin.Omneo.DataTypes.Network;
using Oca.Occ.DataTypes.Network.Event;

namespace Ixdalin.Omneo
{
    public partial class OmneoNetworkDante : Oca.Occ.ControlClasses.Agents.OcaNetworkDante
    {
        /// <summary>
        /// Protected constructor: the native pointer starts null.
        /// </summary>
        protected unsafe OmneoNetworkDante()
        {
          m_bDisposed = false;
          m_native = null;
        }

        /// <summary>
        /// Native release happens only on the first call.
        /// </summary>
        private void DisposeInternal() 
        {
          if(!m_bDisposed) 
          {
            NativeDispose();
            // We don't need to do any managed object deallocation here.
          }

          m_bDisposed = true;
        }

        public unsafe Oca.Occ.DataTypes.Framework.OcaStatus DeleteDirectFlow(OcaUint16 flowId)
        {
          // Like the other calls, this one uses KeepAlive, so the wrapper stays alive for
          // the length of the native call.
          var returnValue = Module1.OmneoNetworkDanteDeleteDirectFlow((global::OmneoNetworkDante*)Native, (ushort)flowId);
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (Oca.Occ.DataTypes.Framework.OcaStatus)returnValue;
        }
        public unsafe Oca.Occ.DataTypes.Framework.OcaStatus SetTxLatency(Oca.Occ.DataTypes.Worker.OcaTimeInterval txLatency)
        {
          // The time interval is narrowed to float for the native call.
          var returnValue = Module1.OmneoNetworkDanteSetTxLatency((global::OmneoNetworkDante*)Native, (float)txLatency);
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (Oca.Occ.DataTypes.Framework.OcaStatus)returnValue;
        }
        public unsafe Oca.Occ.DataTypes.Framework.OcaStatus SetAudioLineInputMux(Ixdalin.Omneo.DataTypes.Network.OmneoAudioLineInputMux mux)
        {
          // The managed enum is cast to the native enum; the two must keep the same underlying
          // values.
          var returnValue = Module1.OmneoNetworkDanteSetAudioLineInputMux((global::OmneoNetworkDante*)Native, (global::OmneoAudioLineInputMux)mux);
          GC.KeepAlive(this); // Keep the object alive until the native function exits
          return (Oca.Occ.DataTypes.Framework.OcaStatus)returnValue;
        }


        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose( [MarshalAs(UnmanagedType.U1)] bool disposing)
        {
          // The managed path is guarded by the disposed flag; the finalizer path calls
          // NativeDispose directly.
          if (disposing)
          {
            try
            {
              DisposeInternal();
            }
            finally
            {
              // The base class is disposed whether or not native release succeeds.
              base.Dispose(disposing);
            }
          }
          else
          {
            try
            {
               NativeDispose();
               // We don't need to do any managed object deallocation here.
            }
            finally
            {
              base.Dispose(disposing);
            }
          }
        }
        /// <summary>
        /// The private constructor means outside code cannot create instances of this type.
        /// </summary>
        public sealed class DanteMediaClock
        {
            private DanteMediaClock() { }
        };
    }
}
