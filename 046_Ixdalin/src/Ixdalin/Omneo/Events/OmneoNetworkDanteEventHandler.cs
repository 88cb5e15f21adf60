/*
 * Turns native Dante network callbacks into .NET events. Each InternalOn method receives raw
 * native arguments and hands them unchanged to the matching On method. Each raise_ method invokes
 * the subscribers of one of nine events. Subscriptions live in delegate fields that the add and
 * remove accessors update under a lock on the handler instance, while raise_ reads the field once
 * without locking. On Dispose, the explicit path goes through the m_bDisposed flag in
 * ReleaseResources, while the finalizer path calls ReleaseNative directly.
 */
namespace Ixdalin.Omneo.Events {
    using Oca.Occ.Proxies.Agents.Events;
    using Oca.Occ.Proxies.Events;
    using System;
    
    
    public partial class OmneoNetworkDanteEventHandler : OcaNetworkDanteEventHandler {
        
        /// <summary>
        /// The flag is set only after ReleaseNative returns. If the release throws, the flag stays
        /// false and a later call tries again. Once a release has succeeded, further calls do
        /// nothing.
        /// </summary>
        private void ReleaseResources() {
            if (!this.m_bDisposed) {
                this.ReleaseNative();
            }
            this.m_bDisposed = true;
        }
        
        public event System.EventHandler<OmneoDirectFlowsChangedEventArgs> DirectFlowsChanged {
            // Synchronized on an instance accessor locks this handler object, so concurrent
            // subscribers cannot overwrite each other's Combine or Remove. Every event in this
            // class uses the same pattern.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                // Combine returns a new delegate instead of changing the old one, which is what
                // lets raise_ work from an unlocked snapshot. Combining with a null field simply
                // yields value.
                this.directFlowsChanged = ((System.EventHandler<OmneoDirectFlowsChangedEventArgs>)(System.Delegate.Combine(this.directFlowsChanged, value)));
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                // Remove takes out the last matching occurrence. Removing a handler that was never
                // added leaves the field unchanged, and removing the only handler sets the field
                // to null.
                this.directFlowsChanged = ((System.EventHandler<OmneoDirectFlowsChangedEventArgs>)(System.Delegate.Remove(this.directFlowsChanged, value)));
            }
        }
        
        [global::System.Runtime.CompilerServices.SpecialName()]
        protected void raise_DirectFlowsChanged(object sender, OmneoDirectFlowsChangedEventArgs e) {
            // The field is copied once, so a concurrent remove that nulls it between the check and
            // the call cannot cause a NullReferenceException. A handler removed after the copy may
            // still be called once.
            System.EventHandler<OmneoDirectFlowsChangedEventArgs> eh = this.directFlowsChanged;
            if (((object)(eh)) != null) {
                // Subscribers run synchronously on the calling thread in subscription order. An
                // exception from one of them stops the remaining subscribers and propagates to the
                // caller.
                eh(sender, e);
            }
        }
        
        /// <summary>
        /// Rx and Tx frames-per-packet changes share one event args type and are told apart only by
        /// which event fires.
        /// </summary>
        public event System.EventHandler<OmneoFramesPerPacketChangedEventArgs> RxFramesPerPacketChanged {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.rxFramesPerPacketChanged = ((System.EventHandler<OmneoFramesPerPacketChangedEventArgs>)(System.Delegate.Combine(this.rxFramesPerPacketChanged, value)));
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.rxFramesPerPacketChanged = ((System.EventHandler<OmneoFramesPerPacketChangedEventArgs>)(System.Delegate.Remove(this.rxFramesPerPacketChanged, value)));
            }
        }
        
        [global::System.Runtime.CompilerServices.SpecialName()]
        protected void raise_RxFramesPerPacketChanged(object sender, OmneoFramesPerPacketChangedEventArgs e) {
            System.EventHandler<OmneoFramesPerPacketChangedEventArgs> eh = this.rxFramesPerPacketChanged;
            if (((object)(eh)) != null) {
                eh(sender, e);
            }
        }
        
        public event System.EventHandler<OmneoFramesPerPacketChangedEventArgs> TxFramesPerPacketChanged {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.txFramesPerPacketChanged = ((System.EventHandler<OmneoFramesPerPacketChangedEventArgs>)(System.Delegate.Combine(this.txFramesPerPacketChanged, value)));
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.txFramesPerPacketChanged = ((System.EventHandler<OmneoFramesPerPacketChangedEventArgs>)(System.Delegate.Remove(this.txFramesPerPacketChanged, value)));
            }
        }
        
        [global::System.Runtime.CompilerServices.SpecialName()]
        protected void raise_TxFramesPerPacketChanged(object sender, OmneoFramesPerPacketChangedEventArgs e) {
            System.EventHandler<OmneoFramesPerPacketChangedEventArgs> eh = this.txFramesPerPacketChanged;
            if (((object)(eh)) != null) {
                eh(sender, e);
            }
        }
        
        public event System.EventHandler<OmneoLatencyChangedEventArgs> TxLatencyChanged {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.txLatencyChanged = ((System.EventHandler<OmneoLatencyChangedEventArgs>)(System.Delegate.Combine(this.txLatencyChanged, value)));
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.txLatencyChanged = ((System.EventHandler<OmneoLatencyChangedEventArgs>)(System.Delegate.Remove(this.txLatencyChanged, value)));
            }
        }
        
        [global::System.Runtime.CompilerServices.SpecialName()]
        protected void raise_TxLatencyChanged(object sender, OmneoLatencyChangedEventArgs e) {
            System.EventHandler<OmneoLatencyChangedEventArgs> eh = this.txLatencyChanged;
            if (((object)(eh)) != null) {
                eh(sender, e);
            }
        }
        
        public event System.EventHandler<OmneoReceiveErrorsChangedEventArgs> ReceiveErrors {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.receiveErrors = ((System.EventHandler<OmneoReceiveErrorsChangedEventArgs>)(System.Delegate.Combine(this.receiveErrors, value)));
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.receiveErrors = ((System.EventHandler<OmneoReceiveErrorsChangedEventArgs>)(System.Delegate.Remove(this.receiveErrors, value)));
            }
        }
        
        [global::System.Runtime.CompilerServices.SpecialName()]
        protected void raise_ReceiveErrors(object sender, OmneoReceiveErrorsChangedEventArgs e) {
            System.EventHandler<OmneoReceiveErrorsChangedEventArgs> eh = this.receiveErrors;
            if (((object)(eh)) != null) {
                eh(sender, e);
            }
        }
        
        public event System.EventHandler<OmneoManualTxFlowDeletedEventArgs> ManualTxFlowDeleted {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.manualTxFlowDeleted = ((System.EventHandler<OmneoManualTxFlowDeletedEventArgs>)(System.Delegate.Combine(this.manualTxFlowDeleted, value)));
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.manualTxFlowDeleted = ((System.EventHandler<OmneoManualTxFlowDeletedEventArgs>)(System.Delegate.Remove(this.manualTxFlowDeleted, value)));
            }
        }
        
        [global::System.Runtime.CompilerServices.SpecialName()]
        protected void raise_ManualTxFlowDeleted(object sender, OmneoManualTxFlowDeletedEventArgs e) {
            System.EventHandler<OmneoManualTxFlowDeletedEventArgs> eh = this.manualTxFlowDeleted;
            if (((object)(eh)) != null) {
                eh(sender, e);
            }
        }
        
        public event System.EventHandler<OmneoManualRxFlowAddedEventArgs> ManualRxFlowAdded {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.manualRxFlowAdded = ((System.EventHandler<OmneoManualRxFlowAddedEventArgs>)(System.Delegate.Combine(this.manualRxFlowAdded, value)));
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.manualRxFlowAdded = ((System.EventHandler<OmneoManualRxFlowAddedEventArgs>)(System.Delegate.Remove(this.manualRxFlowAdded, value)));
            }
        }
        
        [global::System.Runtime.CompilerServices.SpecialName()]
        protected void raise_ManualRxFlowAdded(object sender, OmneoManualRxFlowAddedEventArgs e) {
            System.EventHandler<OmneoManualRxFlowAddedEventArgs> eh = this.manualRxFlowAdded;
            if (((object)(eh)) != null) {
                eh(sender, e);
            }
        }
        
        /// <summary>
        /// Uses the local-flow map args, separate from the direct-flow map that DirectFlowsChanged
        /// carries.
        /// </summary>
        public event System.EventHandler<OmneoLocalFlowsChangedEventArgs> LocalFlowsChanged {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.localFlowsChanged = ((System.EventHandler<OmneoLocalFlowsChangedEventArgs>)(System.Delegate.Combine(this.localFlowsChanged, value)));
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.localFlowsChanged = ((System.EventHandler<OmneoLocalFlowsChangedEventArgs>)(System.Delegate.Remove(this.localFlowsChanged, value)));
            }
        }
        
        [global::System.Runtime.CompilerServices.SpecialName()]
        protected void raise_LocalFlowsChanged(object sender, OmneoLocalFlowsChangedEventArgs e) {
            System.EventHandler<OmneoLocalFlowsChangedEventArgs> eh = this.localFlowsChanged;
            if (((object)(eh)) != null) {
                eh(sender, e);
            }
        }
        
        public event System.EventHandler<OmneoAudioLineInputMuxChangedEventArgs> AudioLineInputMuxChanged {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.audioLineInputMuxChanged = ((System.EventHandler<OmneoAudioLineInputMuxChangedEventArgs>)(System.Delegate.Combine(this.audioLineInputMuxChanged, value)));
            }
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.audioLineInputMuxChanged = ((System.EventHandler<OmneoAudioLineInputMuxChangedEventArgs>)(System.Delegate.Remove(this.audioLineInputMuxChanged, value)));
            }
        }
        
        [global::System.Runtime.CompilerServices.SpecialName()]
        protected void raise_AudioLineInputMuxChanged(object sender, OmneoAudioLineInputMuxChangedEventArgs e) {
            System.EventHandler<OmneoAudioLineInputMuxChangedEventArgs> eh = this.audioLineInputMuxChanged;
            if (((object)(eh)) != null) {
                eh(sender, e);
            }
        }
        
        /// <summary>
        /// No conversion happens here. OnDirectFlowsChanged receives the raw session ID, the blob
        /// pointer, the emitter number and the native flow map exactly as they arrived.
        /// </summary>
        internal unsafe void InternalOnDirectFlowsChanged(ushort sessionID, OcaBlob* context, uint emitterONo, NativeDirectFlowMap* flows, OcaPropertyChangeType changeType) {
            OnDirectFlowsChanged(sessionID, context, emitterONo, flows, changeType);
        }
        
        internal unsafe void InternalOnRxFramesPerPacketChanged(ushort sessionID, OcaBlob* context, uint emitterONo, ushort rxFramesPerPacket, OcaPropertyChangeType changeType) {
            OnRxFramesPerPacketChanged(sessionID, context, emitterONo, rxFramesPerPacket, changeType);
        }
        
        /// <summary>
        /// Rx and Tx frame counts arrive through separate callbacks as plain ushort values, with
        /// only the context passed as a pointer.
        /// </summary>
        internal unsafe void InternalOnTxFramesPerPacketChanged(ushort sessionID, OcaBlob* context, uint emitterONo, ushort txFramesPerPacket, OcaPropertyChangeType changeType) {
            OnTxFramesPerPacketChanged(sessionID, context, emitterONo, txFramesPerPacket, changeType);
        }
        
        /// <summary>
        /// Latency arrives as a raw float, the same representation the flow wrappers read for their
        /// latency field.
        /// </summary>
        internal unsafe void InternalOnTxLatencyChanged(ushort sessionID, OcaBlob* context, uint emitterONo, float latency, OcaPropertyChangeType changeType) {
            OnTxLatencyChanged(sessionID, context, emitterONo, latency, changeType);
        }
        
        /// <summary>
        /// Unlike the property callbacks around it, this one has no change type argument, and the
        /// errors arrive as a generic NativeValue pointer.
        /// </summary>
        internal unsafe void InternalOnReceiveErrors(ushort sessionID, OcaBlob* context, uint emitterONo, NativeValue* receiveErrors) {
            OnReceiveErrors(sessionID, context, emitterONo, receiveErrors);
        }
        
        /// <summary>
        /// The deleted flow arrives as a pointer to the native flow struct, which is the type the
        /// OmneoNetworkDanteFlow explicit operator wraps.
        /// </summary>
        internal unsafe void InternalOnManualTxFlowDeleted(ushort sessionID, OcaBlob* context, uint emitterONo, OmneoNetworkDanteFlow* deletedFlow) {
            OnManualTxFlowDeleted(sessionID, context, emitterONo, deletedFlow);
        }
        
        internal unsafe void InternalOnManualRxFlowAdded(ushort sessionID, OcaBlob* context, uint emitterONo, OmneoNetworkDanteFlow* addedFlow) {
            OnManualRxFlowAdded(sessionID, context, emitterONo, addedFlow);
        }
        
        internal unsafe void InternalOnLocalFlowsChanged(ushort sessionID, OcaBlob* context, uint emitterONo, NativeLocalFlowMap* flows, OcaPropertyChangeType changeType) {
            OnLocalFlowsChanged(sessionID, context, emitterONo, flows, changeType);
        }
        
        /// <summary>
        /// The mux arrives by value rather than by pointer.
        /// </summary>
        internal unsafe void InternalOnAudioLineInputMuxChanged(ushort sessionID, OcaBlob* context, uint emitterONo, OmneoAudioLineInputMux mux, OcaPropertyChangeType changeType) {
            OnAudioLineInputMuxChanged(sessionID, context, emitterONo, mux, changeType);
        }
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()]
        protected override void Dispose([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing) {
            // Explicit Dispose goes through ReleaseResources, so repeated calls release native
            // state only once. The finally runs base.Dispose(true) even if the release throws, and
            // the return keeps the finalizer branch from also running.
            if (disposing) {
                try {
                    this.ReleaseResources();
                } finally {
                    base.Dispose(true);
                }
                return;
            }
            // Finalizer path: ReleaseNative is called directly, without the flag check. The
            // finally then runs base.Dispose(false) even if the release throws.
            try {
                this.ReleaseNative();
            } finally {
                base.Dispose(false);
            }
        }
    }
}
