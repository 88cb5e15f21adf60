using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;

using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.ControlClasses.Framework;
using Oca.Occ.ControlClasses.Agents;
using Oca.Occ.Proxies.Framework;
using Oca.Occ.Proxies.Framework.Events;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.ControlClasses.Network;
using Oca.Occ.Proxies.Agents.Events;
using System.Security.Permissions;

namespace Ixdalin.Omneo.NeighborDiscovery.Events
{
    using OcaPropertyChangeType = Oca.Occ.DataTypes.EventSubscription.OcaPropertyChangeType;
    using OmneoNeighborsChangedEventData = global::Natives.OmneoNeighborsChangedEventData;
    using ProxyRecordRp = global::NativeLocalPortList;
    public partial class OmneoNeighborDiscoveryAgentEventHandler : Oca.Occ.Proxies.Agents.Events.OcaAgentEventHandler
    {
        /// <summary>
        /// Native release happens at most once.
        /// </summary>
        private void DisposeInternal()
        {
          if(!m_bDisposed)
          {
            NativeDispose();
          }

          m_bDisposed = true;
        }

 /// <summary>
/// Releases the unmanaged resources used by the object.
/// </summary>
/// <param name="disposing">
/// If true, it is safe to release managed resources also.
/// </param>
        [HandleProcessCorruptedStateExceptions]
protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
{
  // The managed path checks the disposed flag; the finalizer path does not.
  if (disposing)
  {
    try
    {
      DisposeInternal();
 // We don't need to do any managed object deallocation here.
    }
    finally
    {
      // The base class is disposed even if native release throws.
      base.Dispose(disposing);
    }
  }
  else
  try
  {
    // Finalizer path: only native state is released.
    NativeDispose();
  }
  finally
  {
    base.Dispose(disposing);
  }
}

        /// <summary>
        /// Backing delegate for NeighborsChanged; null while there are no subscribers.
        /// </summary>
        private EventHandler<OmneoNeighborsChangedEventArgs> m_neighborsChangedHandler;

        public event EventHandler<OmneoNeighborsChangedEventArgs> NeighborsChanged
        {
            // Synchronized on the instance, so concurrent subscribe and unsubscribe calls cannot
            // drop handlers.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                // Combine builds a new delegate, so a snapshot already taken by a raiser is not
                // affected.
                m_neighborsChangedHandler = (EventHandler<OmneoNeighborsChangedEventArgs>)Delegate.Combine(m_neighborsChangedHandler, value);
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                m_neighborsChangedHandler = (EventHandler<OmneoNeighborsChangedEventArgs>)Delegate.Remove(m_neighborsChangedHandler, value);
            }
        }

 /// <summary>
/// Raises event NeighborsChanged
/// </summary>
/// <param name="sender">event sender object</param>
/// <param name="e">event arguments</param>
[System.Runtime.CompilerServices.SpecialName]
protected void raise_NeighborsChanged(object sender, OmneoNeighborsChangedEventArgs e)
{
  // The local copy prevents a null call if the last handler is removed between the check and the
  // call.
  EventHandler<OmneoNeighborsChangedEventArgs> evt = m_neighborsChangedHandler;
  if (null != evt) evt(sender, e);
}

        /// <summary>
        /// Backing delegate for IsOverflowChanged.
        /// </summary>
        private EventHandler<OmneoIsOverflowChangedEventArgs> m_isOverflowChangedHandler;

        public event EventHandler<OmneoIsOverflowChangedEventArgs> IsOverflowChanged
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                m_isOverflowChangedHandler = (EventHandler<OmneoIsOverflowChangedEventArgs>)Delegate.Combine(m_isOverflowChangedHandler, value);
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                m_isOverflowChangedHandler = (EventHandler<OmneoIsOverflowChangedEventArgs>)Delegate.Remove(m_isOverflowChangedHandler, value);
            }
        }

 /// <summary>
/// Raises event IsOverflowChanged
/// </summary>
/// <param name="sender">event sender object</param>
/// <param name="e">event arguments</param>
[System.Runtime.CompilerServices.SpecialName]
protected void raise_IsOverflowChanged(object sender, OmneoIsOverflowChangedEventArgs e)
{
  // The snapshot keeps the null check and the invocation consistent across threads.
  EventHandler<OmneoIsOverflowChangedEventArgs> evt = m_isOverflowChangedHandler;
  if (null != evt) evt(sender, e);
}

        /// <summary>
        /// Backing delegate for LocalPortsChanged.
        /// </summary>
        private EventHandler<OmneoLocalPortsChangedEventArgs> m_localPortsChangedHandler;

        public event EventHandler<OmneoLocalPortsChangedEventArgs> LocalPortsChanged
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                m_localPortsChangedHandler = (EventHandler<OmneoLocalPortsChangedEventArgs>)Delegate.Combine(m_localPortsChangedHandler, value);
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                m_localPortsChangedHandler = (EventHandler<OmneoLocalPortsChangedEventArgs>)Delegate.Remove(m_localPortsChangedHandler, value);
            }
        }

 /// <summary>
/// Raises event LocalPortsChanged
/// </summary>
/// <param name="sender">event sender object</param>
/// <param name="e">event arguments</param>
[System.Runtime.CompilerServices.SpecialName]
protected void raise_LocalPortsChanged(object sender, OmneoLocalPortsChangedEventArgs e)
{
  // Raising with no subscribers does nothing.
  EventHandler<OmneoLocalPortsChangedEventArgs> evt = m_localPortsChangedHandler;
  if (null != evt) evt(sender, e);
}


        /// <summary>
        /// Called by generated native code for event NeighborsChanged
        /// </summary>
        /// <param name="sessionID">indicates whether returned event is sent directly (0) or from notification we are subscribed to</param>
        /// <param name="context">event context</param>
        /// <param name="emitterONo">event emitter object number</param>
        /// <param name="neighbors">emitted event argument</param>
        /// <param name="changeType">emitted event argument</param>
        internal unsafe void InternalOnNeighborsChanged(UInt16 sessionID, OcaBlob* context, UInt32 emitterONo, OmneoNeighborsChangedEventData* neighbors, OcaPropertyChangeType changeType)
        {
          // The neighbors pointer is owned by the native caller and is valid only during this
          // callback.
          OnNeighborsChanged(sessionID, context, emitterONo, neighbors, changeType);
        }

        /// <summary>
        /// Called by generated native code for event LocalPortsChanged
        /// </summary>
        /// <param name="sessionID">indicates whether returned event is sent directly (0) or from notification we are subscribed to</param>
        /// <param name="context">event context</param>
        /// <param name="emitterONo">event emitter object number</param>
        /// <param name="localPorts">emitted event argument</param>
        /// <param name="changeType">emitted event argument</param>
        internal unsafe void InternalOnLocalPortsChanged(UInt16 sessionID, OcaBlob* context, UInt32 emitterONo, ProxyRecordRp* localPorts, OcaPropertyChangeType changeType)
        {
          // The localPorts record pointer must not be kept after this callback returns.
          OnLocalPortsChanged(sessionID, context, emitterONo, localPorts, changeType);
        }

        /// <summary>
        /// Called by generated native code for event IsOverflowChanged
        /// </summary>
        /// <param name="sessionID">indicates whether returned event is sent directly (0) or from notification we are subscribed to</param>
        /// <param name="context">event context</param>
        /// <param name="emitterONo">event emitter object number</param>
        /// <param name="isOverflow">emitted event argument</param>
        /// <param name="changeType">emitted event argument</param>
        internal unsafe void InternalOnIsOverflowChanged(UInt16 sessionID, OcaBlob* context, UInt32 emitterONo, [MarshalAs(UnmanagedType.U1)] bool isOverflow, OcaPropertyChangeType changeType)
        {
          // changeType tells handlers how the overflow flag changed; it is passed on unchanged.
          OnIsOverflowChanged(sessionID, context, emitterONo, isOverflow, changeType);
        }

    }
}
