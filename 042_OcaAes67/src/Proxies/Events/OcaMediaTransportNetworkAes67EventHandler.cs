/*
 * Holds the managed subscriber lists for five AES67 change events: send and receive packet times,
 * minimum and maximum receive buffer capacity, and transmission time variation. Native
 * notifications arrive through the internal InternalOn methods, which pass their raw arguments
 * unchanged to the matching On method. The protected raise methods invoke whatever handlers the
 * public events have collected. Adding and removing handlers locks the instance, while raising
 * reads a snapshot without a lock. Disposal releases native state at most once on the explicit
 * path, calls ReleaseNative directly on the finalizer path, and always hands on to the base class.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using Oca.Occ.Proxies.Networks.Events;
namespace Oca.Aes67.Proxies.Events {
    /// <summary>OcaMediaTransportNetworkAes67EventHandler event handler class</summary>
    public partial class OcaMediaTransportNetworkAes67EventHandler : OcaMediaTransportNetworkEventHandler
    {
        /// <summary>
        /// Each field holds the combined delegate for one event and is null while nobody is
        /// subscribed. The event accessors replace it with a new delegate on every add and remove.
        /// </summary>
        private EventHandler<OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs> sendPacketTimesChangedHandlers;
        private EventHandler<OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs> receivePacketTimesChangedHandlers;
        private EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs> minReceiveBufferCapacityChangedHandlers;
        private EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs> maxReceiveBufferCapacityChangedHandlers;
        private EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs> transmissionTimeVariationChangedHandlers;
        /// <summary>
        /// Releases native state only while m_bDisposed is still false, then sets it, so a second
        /// explicit Dispose skips ReleaseNative.
        /// </summary>
        private void Destroy()
        {
            if(!m_bDisposed)
            {
                ReleaseNative();
            }
            m_bDisposed = true;
        }
        public event EventHandler<OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs> SendPacketTimesChanged 
        {
            // Synchronized on an instance accessor locks this object. Adds and removes on all five
            // events are therefore serialized against each other, and no concurrent update is
            // lost.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                // Delegate.Combine with a null list returns value alone. Adding the same handler
                // twice puts it in the list twice, and it is then invoked twice per raise.
                sendPacketTimesChangedHandlers = (EventHandler<OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs>)Delegate.Combine(sendPacketTimesChangedHandlers, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                // Delegate.Remove drops the last matching entry, so one remove undoes one add.
                // Removing a handler that was never added leaves the list unchanged, and removing
                // the only remaining one sets the field back to null.
                sendPacketTimesChangedHandlers = (EventHandler<OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs>)Delegate.Remove(sendPacketTimesChangedHandlers, value);
            }
        }
        /// <remarks>raise_SendPacketTimesChanged invokes the EventHandlers registered for SendPacketTimesChanged.</remarks>
        [SpecialName]
        protected void raise_SendPacketTimesChanged(object sender, OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs e)
        {
            // The field is copied to a local first, so a concurrent remove that swaps in a new
            // delegate cannot make it null between the check and the call. Handlers run
            // synchronously on the raising thread, and an exception from one stops the rest from
            // running.
            EventHandler<OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs> handlers = sendPacketTimesChangedHandlers;
            if(null != handlers)
            {
                handlers(sender,e);
            }
        }
        public event EventHandler<OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs> ReceivePacketTimesChanged 
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                receivePacketTimesChangedHandlers = (EventHandler<OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs>)Delegate.Combine(receivePacketTimesChangedHandlers, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                receivePacketTimesChangedHandlers = (EventHandler<OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs>)Delegate.Remove(receivePacketTimesChangedHandlers, value);
            }
        }
        /// <remarks>raise_ReceivePacketTimesChanged invokes the EventHandlers registered for ReceivePacketTimesChanged.</remarks>
        [SpecialName]
        protected void raise_ReceivePacketTimesChanged(object sender, OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs e)
        {
            // This uses the same snapshot-then-invoke pattern as raise_SendPacketTimesChanged,
            // over the receive-side list.
            EventHandler<OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs> handlers = receivePacketTimesChangedHandlers;
            if(null != handlers)
            {
                handlers(sender,e);
            }
        }
        /// <summary>
        /// This event and the two after it share the TimeIntervalChanged argument type, while the
        /// two packet-time events share the PacketTimesChanged type.
        /// </summary>
        public event EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs> MinReceiveBufferCapacityChanged 
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                minReceiveBufferCapacityChangedHandlers = (EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs>)Delegate.Combine(minReceiveBufferCapacityChangedHandlers, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                minReceiveBufferCapacityChangedHandlers = (EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs>)Delegate.Remove(minReceiveBufferCapacityChangedHandlers, value);
            }
        }
        /// <remarks>raise_MinReceiveBufferCapacityChanged invokes the EventHandlers registered for MinReceiveBufferCapacityChanged.</remarks>
        [SpecialName]
        protected void raise_MinReceiveBufferCapacityChanged(object sender, OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs e)
        {
            // A raise with no subscribers does nothing, because the snapshot is null.
            EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs> handlers = minReceiveBufferCapacityChangedHandlers;
            if(null != handlers)
            {
                handlers(sender,e);
            }
        }
        public event EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs> MaxReceiveBufferCapacityChanged 
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                maxReceiveBufferCapacityChangedHandlers = (EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs>)Delegate.Combine(maxReceiveBufferCapacityChangedHandlers, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                maxReceiveBufferCapacityChangedHandlers = (EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs>)Delegate.Remove(maxReceiveBufferCapacityChangedHandlers, value);
            }
        }
        /// <remarks>raise_MaxReceiveBufferCapacityChanged invokes the EventHandlers registered for MaxReceiveBufferCapacityChanged.</remarks>
        [SpecialName]
        protected void raise_MaxReceiveBufferCapacityChanged(object sender, OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs e)
        {
            // Reads only the maximum-capacity list, so handlers attached to
            // MinReceiveBufferCapacityChanged are not called here.
            EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs> handlers = maxReceiveBufferCapacityChangedHandlers;
            if(null != handlers)
            {
                handlers(sender,e);
            }
        }
        public event EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs> TransmissionTimeVariationChanged 
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                transmissionTimeVariationChangedHandlers = (EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs>)Delegate.Combine(transmissionTimeVariationChangedHandlers, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                transmissionTimeVariationChangedHandlers = (EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs>)Delegate.Remove(transmissionTimeVariationChangedHandlers, value);
            }
        }
        /// <remarks>raise_TransmissionTimeVariationChanged invokes the EventHandlers registered for TransmissionTimeVariationChanged.</remarks>
        [SpecialName]
        protected void raise_TransmissionTimeVariationChanged(object sender, OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs e)
        {
            // Like the other raise methods, this passes sender and e through unchanged to every
            // subscribed handler in the order they were added.
            EventHandler<OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs> handlers = transmissionTimeVariationChangedHandlers;
            if(null != handlers)
            {
                handlers(sender,e);
            }
        }
        /// <summary>
        /// Each InternalOn method forwards the session ID, context blob, emitter object number, new
        /// value and change type unchanged to its On method. The packet-time callbacks carry an
        /// OcaBuffer pointer, while the three time-interval callbacks carry a float.
        /// </summary>
        unsafe internal void InternalOnSendPacketTimesChanged(ushort sessionID, OcaBlob* context, uint emitterONo, OcaBuffer* sendPacketTimes, OcaPropertyChangeType changeType)
        {
            OnSendPacketTimesChanged(sessionID,context,emitterONo,sendPacketTimes,changeType);
        }
        unsafe internal void InternalOnReceivePacketTimesChanged(ushort sessionID, OcaBlob* context, uint emitterONo, OcaBuffer* receivePacketTimes, OcaPropertyChangeType changeType)
        {
            OnReceivePacketTimesChanged(sessionID,context,emitterONo,receivePacketTimes,changeType);
        }
        unsafe internal void InternalOnMinReceiveBufferCapacityChanged(ushort sessionID, OcaBlob* context, uint emitterONo, float minReceiveBufferCapacity, OcaPropertyChangeType changeType)
        {
            OnMinReceiveBufferCapacityChanged(sessionID,context,emitterONo,minReceiveBufferCapacity,changeType);
        }
        unsafe internal void InternalOnMaxReceiveBufferCapacityChanged(ushort sessionID, OcaBlob* context, uint emitterONo, float maxReceiveBufferCapacity, OcaPropertyChangeType changeType)
        {
            OnMaxReceiveBufferCapacityChanged(sessionID,context,emitterONo,maxReceiveBufferCapacity,changeType);
        }
        unsafe internal void InternalOnTransmissionTimeVariationChanged(ushort sessionID, OcaBlob* context, uint emitterONo, float transmissionTimeVariation, OcaPropertyChangeType changeType)
        {
            OnTransmissionTimeVariationChanged(sessionID,context,emitterONo,transmissionTimeVariation,changeType);
        }
        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // On the explicit path, Destroy releases native state at most once, and
            // base.Dispose(true) runs in the finally block even if that throws.
            if(disposing)
            {
                try
                {
                    Destroy();
                } 
                finally
                {
                    base.Dispose(true);
                }
            } else
            {
                // On the finalizer path ReleaseNative is called directly, and the finally block
                // keeps base.Dispose(false) running even if it throws.
                try
                {
                    ReleaseNative();
                } 
                finally
                {
                    base.Dispose(false);
                }
            }
        }
    }
}
