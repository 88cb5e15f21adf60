/*
 * Exposes the SerialNumberChanged event of a serial-number agent event handler. Native code enters
 * through InternalOnSerialNumberChanged, which passes the raw pointers to OnSerialNumberChanged.
 * That method builds the event data, and raise_SerialNumberChanged delivers it to the subscribers
 * in m_SerialNumberChanged. Disposal releases the native part and then disposes the base agent
 * handler.
 */
using Oca;
using Oca.Occ;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.Proxies.Agents.Events;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Ixdalin.Omneo.Events
{
    using OcaPropertyChangeType = Oca.Occ.DataTypes.EventSubscription.OcaPropertyChangeType;
    public partial class OmneoSerialNumberAgentEventHandler : OcaAgentEventHandler
    {
        /// <summary>
        /// Both accessors lock this instance through Synchronized, so concurrent subscribe and
        /// unsubscribe calls each see the other's updated delegate list.
        /// </summary>
        public event EventHandler<OmneoSerialNumberEventArgs> SerialNumberChanged
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.m_SerialNumberChanged =
                    (EventHandler<OmneoSerialNumberEventArgs>)
                    Delegate.Combine(
                        (Delegate)(this.m_SerialNumberChanged),
                        (Delegate)value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.m_SerialNumberChanged =
                    (EventHandler<OmneoSerialNumberEventArgs>)
                    Delegate.Remove(
                        (Delegate)(this.m_SerialNumberChanged),
                        (Delegate)value);
            }
        }
        /// <summary>
        /// Takes a local copy of the delegate before testing it, so the invocation can't see a null
        /// field left by a parallel unsubscribe. When nobody subscribed, nothing happens.
        /// </summary>
        [SpecialName]
        protected void raise_SerialNumberChanged(
                        object sender,
                        OmneoSerialNumberEventArgs e)
        {
            EventHandler<OmneoSerialNumberEventArgs> handler = this.m_SerialNumberChanged;
            if (null != handler)
                handler(sender, e);
        }
        /// <summary>
        /// On an explicit call, the release is guarded by the disposal flag. On a finalizer call,
        /// NativeDispose runs unguarded. The base Dispose follows in a finally block on both paths.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected override unsafe void Dispose(
            [MarshalAs(UnmanagedType.U1)] bool explicitInvocation)
        {
            if(explicitInvocation)
            {
                try
                {
                    DisposeInternal();
                }
                finally
                {
                    base.Dispose(explicitInvocation);
                }
            }
            else
            {
                try
                {
                    NativeDispose();
                }
                finally
                {
                    base.Dispose(explicitInvocation);
                }
            }
        }
        /// <summary>
        /// A second explicit Dispose finds m_bDisposed set and skips the release.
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
        /// The native parameter named response is the serial number string and is passed on as
        /// serialNumber.
        /// </summary>
        internal unsafe void InternalOnSerialNumberChanged(
            UInt16 sessionID, OcaBlob* context, uint emitterONo,
            OcaString* response, OcaPropertyChangeType changeType)
        {
            OnSerialNumberChanged(sessionID, context, emitterONo, response,
                changeType);
        }
    }
}
