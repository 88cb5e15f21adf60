/*
 * Wraps a native Dante node pointer in a managed object that raises its notifications as .NET
 * events. StartReceivingRemoteEvents starts a named background thread whose static entry point,
 * RunOmneoDanteNode, receives this instance as its argument. StopReceivingRemoteEvents clears
 * m_bRunning, waits up to 5 seconds, and aborts the thread if it has not finished. The internal
 * On* callbacks turn raw values into event-args objects and raise them through the raise_* helpers
 * on the calling thread. Disposal releases the native node through ReleaseNative, and a 24-byte
 * StdString struct at the end hands its copy and destroy work to Module1.
 */
using System;
using System.Linq;
using System.Threading;
using System.Runtime.InteropServices;

using Ixdalin.Omneo.HostInterface;

namespace Ixdalin.Omneo.HostInterface.Interfaces
{
    /// <summary>
    /// Dante node interface
    /// </summary>
    public partial class OmneoDanteNode : IDisposable
    {
        //! Manual TX flow was created
        public event EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeManualTxFlowCreatedEventArgs> ManualTxFlowCreated;

        //! Manual RX flow was created
        public event EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeManualRxFlowCreatedEventArgs> ManualRxFlowCreated;

        //! A manual flow was deleted
        public event EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeManualFlowDeletedEventArgs> ManualFlowDeleted;

        //! Subscription was added
        public event EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeSubscriptionAddedEventArgs> SubscriptionAdded;

        //! Subscription was deleted
        public event EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeSubscriptionDeletedEventArgs> SubscriptionDeleted;

        //! Device subscription RX latency changed
        public event EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeRxLatencyChangedEventArgs> RxLatencyChanged;

        //! Connection to another device was lost unexpectedly
        public event EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeConnectionLostEventArgs> ConnectionLost;

        #region IDisposable Members

        /// <summary>
        /// Finalizer
        /// </summary>
        ~OmneoDanteNode()
        {
            // Runs only when Dispose() was never called, because Dispose() suppresses
            // finalization; passing false takes the unmanaged-only branch of Dispose(bool).
            Dispose(false);
        }

        /// <summary>
        /// Set by DisposeCore so that a second Dispose() call does not release the native node
        /// again.
        /// </summary>
        private bool m_bDisposed;

        private void DisposeCore()
        {
            // A repeated Dispose() finds the flag already true and skips ReleaseNative.
            if (!this.m_bDisposed)
            {
                this.ReleaseNative();
            }
            // The flag is set only after ReleaseNative returns; if ReleaseNative throws, the flag
            // stays false and a later Dispose() tries the release again.
            this.m_bDisposed = true;
        }

        /// <summary>
        /// On .NET Framework this attribute lets handlers in this method see corrupted-state
        /// exceptions, such as access violations raised by native code.
        /// </summary>
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
        {
            // disposing is true when called from Dispose() and false from the finalizer; the
            // finalizer branch calls ReleaseNative directly, without the m_bDisposed check in
            // DisposeCore.
            if (disposing)
            {
                this.DisposeCore();
            }
            else
            {
                // Dispose of unmanaged resources.
                this.ReleaseNative();
            }
        }

        /// <summary>
        /// Releases all resources used by this object.
        /// </summary>
        public void Dispose()
        {
            // Dispose of managed and unmanaged resources.
            this.Dispose(true);

            // Tell the garbage collector not to call the finalizer
            // since all resources will be cleaned up by this Dispose method
            GC.SuppressFinalize(this);
        }

        #endregion

        /// <summary>
        /// Native Dante node owned by this wrapper and released by ReleaseNative during disposal.
        /// </summary>
        private unsafe IOmneoDanteNode* m_native;

        /// <summary>
        /// Start receiving remote events
        /// </summary>
        public void StartReceivingRemoteEvents()
        {
            // Set before the thread starts, because StopReceivingRemoteEvents acts only while this
            // flag is true; without it the thread could never be joined.
            this.m_bRunning = true;
            // The entry point is static, so the instance reaches it only through the Start(this)
            // argument below.
            ParameterizedThreadStart local1 = new ParameterizedThreadStart(OmneoDanteNode.RunOmneoDanteNode);
            Thread local2 = new Thread(local1);
            this.m_runThread = local2;
            this.m_runThread.Name = "OmneoDanteNodeRunThread";
            // As a background thread it does not keep the process alive at exit if
            // StopReceivingRemoteEvents is never called.
            this.m_runThread.IsBackground = true;
            this.m_runThread.Start(this);
        }

        private Thread m_runThread;

        /// <summary>
        /// Stop request flag; StopReceivingRemoteEvents clears it before joining m_runThread.
        /// </summary>
        private bool m_bRunning;

        /// <summary>
        /// Stop receiving remote events
        /// </summary>
        public void StopReceivingRemoteEvents()
        {
            // A stop without a prior start, or a second stop, does nothing because the flag is
            // already false.
            if (this.m_bRunning)
            {
                this.m_bRunning = false;
                // Join returns false if the thread has not ended within 5000 ms (5 seconds) of the
                // flag being cleared.
                bool local0 = this.m_runThread.Join(5000);
                if (!local0)
                {
                    this.m_runThread.Abort();
                }
                // Dropping the reference lets a later StartReceivingRemoteEvents create a fresh
                // thread.
                this.m_runThread = null;
            }
        }

        private Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeEventHandler m_eventHandler;

        /// <summary>
        /// SpecialName marks this as the raise method of the event pattern. All seven raise_*
        /// helpers work the same way: they take a snapshot of the delegate and invoke it only if a
        /// handler is attached.
        /// </summary>
        [System.Runtime.CompilerServices.SpecialName]
        protected void raise_ManualTxFlowCreated(object value0, Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeManualTxFlowCreatedEventArgs value1)
        {
            // Copy to a temporary variable to be thread-safe.
            EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeManualTxFlowCreatedEventArgs> local0 = this.ManualTxFlowCreated;
            // Reading the event field once into local0 means a handler removed on another thread
            // between the check and the call cannot cause a NullReferenceException.
            if (local0 != null)
            {
                // Handlers run synchronously on the caller's thread, and an exception from any
                // handler propagates back to the On* method that raised it.
                local0(value0, value1);
            }
        }

        [System.Runtime.CompilerServices.SpecialName]
        protected void raise_ManualRxFlowCreated(object value0, Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeManualRxFlowCreatedEventArgs value1)
        {
            // Copy to a temporary variable to be thread-safe.
            EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeManualRxFlowCreatedEventArgs> local0 = this.ManualRxFlowCreated;
            if (local0 != null)
            {
                // With no subscribers the notification is silently dropped, and the same holds for
                // every raise_* helper.
                local0(value0, value1);
            }
        }

        [System.Runtime.CompilerServices.SpecialName]
        protected void raise_ManualFlowDeleted(object value0, Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeManualFlowDeletedEventArgs value1)
        {
            // Copy to a temporary variable to be thread-safe.
            EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeManualFlowDeletedEventArgs> local0 = this.ManualFlowDeleted;
            if (local0 != null)
            {
                local0(value0, value1);
            }
        }

        [System.Runtime.CompilerServices.SpecialName]
        protected void raise_SubscriptionAdded(object value0, Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeSubscriptionAddedEventArgs value1)
        {
            // Copy to a temporary variable to be thread-safe.
            EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeSubscriptionAddedEventArgs> local0 = this.SubscriptionAdded;
            if (local0 != null)
            {
                local0(value0, value1);
            }
        }

        [System.Runtime.CompilerServices.SpecialName]
        protected void raise_SubscriptionDeleted(object value0, Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeSubscriptionDeletedEventArgs value1)
        {
            // Copy to a temporary variable to be thread-safe.
            EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeSubscriptionDeletedEventArgs> local0 = this.SubscriptionDeleted;
            if (local0 != null)
            {
                local0(value0, value1);
            }
        }

        [System.Runtime.CompilerServices.SpecialName]
        protected void raise_RxLatencyChanged(object value0, Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeRxLatencyChangedEventArgs value1)
        {
            // Copy to a temporary variable to be thread-safe.
            EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeRxLatencyChangedEventArgs> local0 = this.RxLatencyChanged;
            if (local0 != null)
            {
                local0(value0, value1);
            }
        }

        [System.Runtime.CompilerServices.SpecialName]
        protected void raise_ConnectionLost(object value0, Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeConnectionLostEventArgs value1)
        {
            // Copy to a temporary variable to be thread-safe.
            EventHandler<Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeConnectionLostEventArgs> local0 = this.ConnectionLost;
            if (local0 != null)
            {
                local0(value0, value1);
            }
        }

        /// <summary>
        /// Wraps the flow id in event args and raises ManualFlowDeleted with this node as sender.
        /// </summary>
        internal void OnManualFlowDeleted(ushort flowId)
        {
            Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeManualFlowDeletedEventArgs local0 = new Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeManualFlowDeletedEventArgs(flowId);
            this.raise_ManualFlowDeleted(this, local0);
        }

        /// <summary>
        /// label points to a native StdString; Module1.ConvertString turns it into a managed string
        /// before the event is raised, so handlers never receive the native pointer.
        /// </summary>
        internal unsafe void OnSubscriptionAdded(ushort receiveChannel, StdString* label)
        {
            Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeSubscriptionAddedEventArgs local0 = new Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeSubscriptionAddedEventArgs(receiveChannel, Module1.ConvertString(label));
            this.raise_SubscriptionAdded(this, local0);
        }

        internal void OnSubscriptionDeleted(ushort receiveChannel)
        {
            Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeSubscriptionDeletedEventArgs local0 = new Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeSubscriptionDeletedEventArgs(receiveChannel);
            this.raise_SubscriptionDeleted(this, local0);
        }

        internal void OnReceiveStatusChanged(ushort receiveChannel, global::ReceiverStatus status)
        {
        }

        /// <summary>
        /// The latency value is passed to handlers unchanged.
        /// </summary>
        internal void OnRxLatencyChanged(uint currentRxLatency)
        {
            Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeRxLatencyChangedEventArgs local0 = new Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeRxLatencyChangedEventArgs(currentRxLatency);
            this.raise_RxLatencyChanged(this, local0);
        }

        /// <summary>
        /// The event args carry no data; the sender alone identifies which node lost its
        /// connection.
        /// </summary>
        internal void OnConnectionLost()
        {
            Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeConnectionLostEventArgs local0 = new Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeConnectionLostEventArgs();
            this.raise_ConnectionLost(this, local0);
        }
    }
}

/// <summary>
/// Sequential layout with Size = 24 and no fields reserves 24 opaque bytes, so instances serve only
/// as storage that native routines handle through pointers.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 24)]
internal struct StdString
{
    /// <summary>
    /// Copying from source into target is delegated to Module1.duk rather than done by struct
    /// assignment.
    /// </summary>
    public static unsafe void CopyFrom(StdString* target, StdString* source)
    {
        Module1.duk(target, source);
    }

    /// <summary>
    /// Destruction of the string at target is delegated to Module1.djz.
    /// </summary>
    public static unsafe void Destruct(StdString* target)
    {
        Module1.djz(target);
    }
}
