using System;
using System.Runtime.InteropServices;
using System.Security;
using System.Runtime.ExceptionServices;
using System.Threading;

namespace Ixdalin.Omneo.HostInterface.Events
{
    /// <summary>
    /// Provides data for the OmneoDanteNodeManualTxFlowCreated event
    /// </summary>
    public class OmneoDanteNodeManualTxFlowCreatedEventArgs : System.EventArgs
    {
        /// <summary>
        /// Values are fixed at construction, and the collections are read-only wrappers that
        /// subscribers cannot change.
        /// </summary>
        private ushort m_flowId;
        private System.Collections.ObjectModel.ReadOnlyCollection<String> m_destinationIpAddresses;
        private System.Collections.ObjectModel.ReadOnlyCollection<ushort> m_destinationPorts;
        private System.Collections.ObjectModel.ReadOnlyCollection<ushort> m_nrChannelsPerSlot;
        private System.Collections.ObjectModel.ReadOnlyCollection<ushort> m_channels;

        /// <summary>
        /// The ID of the created manual TX flow (public identifier, used by both controller and dante application)
        /// </summary>
        public ushort FlowId
        {
            get { return m_flowId; }
        }

        /// <summary>
        /// The list of unicast destination IP address of the manual flow as a string array
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<String> DestinationIpAddresses
        {
            get { return m_destinationIpAddresses; }
        }

        /// <summary>
        /// The list of unicast destination ports of the manual flow
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<ushort> DestinationPorts
        {
            get { return m_destinationPorts; }
        }

        /// <summary>
        /// The configuration of the links: number of channels per slot.
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<ushort> NrChannelsPerSlot
        {
            get { return m_nrChannelsPerSlot; }
        }

        /// <summary>
        /// The associated flow details.
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<ushort> Channels
        {
            get { return m_channels; }
        }

        /// <summary>
        /// Built only inside this assembly from native flow data. Destinations, ports, per-slot
        /// channel counts and channels arrive as separate parallel lists.
        /// </summary>
        internal OmneoDanteNodeManualTxFlowCreatedEventArgs(ushort flowId, System.Collections.ObjectModel.ReadOnlyCollection<String> destinationIpAddresses, System.Collections.ObjectModel.ReadOnlyCollection<ushort> destinationPorts, System.Collections.ObjectModel.ReadOnlyCollection<ushort> nrChannelsPerSlot, System.Collections.ObjectModel.ReadOnlyCollection<ushort> channelIds)
        {
            m_flowId = flowId;
            m_destinationIpAddresses = destinationIpAddresses;
            m_destinationPorts = destinationPorts;
            m_nrChannelsPerSlot = nrChannelsPerSlot;
            m_channels = channelIds;
        }
    };

    /// <summary>
    /// Provides data for the OmneoDanteNodeManualRxFlowCreated event
    /// </summary>
    public class OmneoDanteNodeManualRxFlowCreatedEventArgs : System.EventArgs
    {
        private ushort m_flowId;
        private System.Collections.ObjectModel.ReadOnlyCollection<String> m_destinationIpAddresses;
        private System.Collections.ObjectModel.ReadOnlyCollection<ushort> m_destinationPorts;
        private System.Collections.ObjectModel.ReadOnlyCollection<ushort> m_nrChannelsPerSlot;
        private System.Collections.ObjectModel.ReadOnlyCollection<ushort> m_channels;

        /// <summary>
        /// The ID of the created manual RX flow (public identifier, used by both controller and dante application)
        /// </summary>
        public ushort FlowId
        {
            get { return m_flowId; }
        }

        /// <summary>
        /// The list of unicast destination IP address of the manual flow as a string array
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<String> DestinationIpAddresses
        {
            get { return m_destinationIpAddresses; }
        }

        /// <summary>
        /// The list of unicast destination ports of the manual flow
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<ushort> DestinationPorts
        {
            get { return m_destinationPorts; }
        }

        /// <summary>
        /// The configuration of the links: number of channels per slot.
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<ushort> NrChannelsPerSlot
        {
            get { return m_nrChannelsPerSlot; }
        }

        /// <summary>
        /// The associated flow details.
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<ushort> Channels
        {
            get { return m_channels; }
        }

        /// <summary>
        /// Mirrors the TX args with the same list layout, so handlers can share their parsing
        /// logic.
        /// </summary>
        internal OmneoDanteNodeManualRxFlowCreatedEventArgs(ushort flowId, System.Collections.ObjectModel.ReadOnlyCollection<String> destinationIpAddresses, System.Collections.ObjectModel.ReadOnlyCollection<ushort> destinationPorts, System.Collections.ObjectModel.ReadOnlyCollection<ushort> nrChannelsPerSlot, System.Collections.ObjectModel.ReadOnlyCollection<ushort> channelIds)
        {
            m_flowId = flowId;
            m_destinationIpAddresses = destinationIpAddresses;
            m_destinationPorts = destinationPorts;
            m_nrChannelsPerSlot = nrChannelsPerSlot;
            m_channels = channelIds;
        }
    };

    /// <summary>
    /// Provides data for the OmneoDanteNodeManualFlowDeleted event
    /// </summary>
    public class OmneoDanteNodeManualFlowDeletedEventArgs : System.EventArgs
    {
        private ushort m_flowId;

        /// <summary>
        /// The ID of the flow that has been deleted (public identifier, used by both controller and dante application)
        /// </summary>
        public ushort FlowId
        {
            get { return m_flowId; }
        }

        internal OmneoDanteNodeManualFlowDeletedEventArgs(ushort flowId)
        {
            m_flowId = flowId;
        }
    };

    /// <summary>
    /// Provides data for the OmneoDanteNodeSubscriptionAdded event
    /// </summary>
    public class OmneoDanteNodeSubscriptionAddedEventArgs : System.EventArgs
    {
        private ushort m_receiveChannelPosition;
        private String m_subscriptionLabel;

        /// <summary>
        /// The position of the receive channel that has been added through a subscription
        /// </summary>
        public ushort ReceiveChannelPosition
        {
            get { return m_receiveChannelPosition; }
        }

        /// <summary>
        /// The image name of the rx channel on the remote device
        /// </summary>
        public String SubscriptionLabel
        {
            get { return m_subscriptionLabel; }
        }

        internal OmneoDanteNodeSubscriptionAddedEventArgs(ushort receiveChannel, String label)
        {
            m_receiveChannelPosition = receiveChannel;
            m_subscriptionLabel = label;
        }
    };

    /// <summary>
    /// Provides data for the OmneoDanteNodeSubscriptionDeleted event
    /// </summary>
    public class OmneoDanteNodeSubscriptionDeletedEventArgs : System.EventArgs
    {
        private ushort m_receiveChannelPosition;

        /// <summary>
        /// The position of the receive channel that has had its subscription removed
        /// </summary>
        public ushort ReceiveChannelPosition
        {
            get { return m_receiveChannelPosition; }
        }

        internal OmneoDanteNodeSubscriptionDeletedEventArgs(ushort receiveChannel)
        {
            m_receiveChannelPosition = receiveChannel;
        }
    };

    /// <summary>
    /// Provides data for the OmneoDanteNodeReceiveStatusChanged event
    /// </summary>
    public class OmneoDanteNodeReceiveStatusChangedEventArgs : System.EventArgs
    {
        private ushort m_receiveChannel;
        private Interfaces.ReceiverStatus m_status;

        /// <summary>
        /// The receive channel position affected by the change of status event
        /// </summary>
        public ushort ReceiveChannel
        {
            get { return m_receiveChannel; }
        }

        /// <summary>
        /// The status of the receive channel
        /// </summary>
        public Interfaces.ReceiverStatus Status
        {
            get { return m_status; }
        }

        internal OmneoDanteNodeReceiveStatusChangedEventArgs(ushort receiveChannel, Interfaces.ReceiverStatus status)
        {
            m_receiveChannel = receiveChannel;
            m_status = status;
        }
    };

    /// <summary>
    /// Provides data for the OmneoDanteNodeRxLatencyChanged event
    /// </summary>
    public class OmneoDanteNodeRxLatencyChangedEventArgs : System.EventArgs
    {
        private uint m_rxLatency;

        /// <summary>
        /// The new RX latency value
        /// </summary>
        public uint RxLatency
        {
            get { return m_rxLatency; }
        }

        internal OmneoDanteNodeRxLatencyChangedEventArgs(uint rxLatency)
        {
            m_rxLatency = rxLatency;
        }
    };

    /// <summary>
    /// Provides data for the OmneoDanteNodeConnectionLost event
    /// </summary>
    public class OmneoDanteNodeConnectionLostEventArgs : System.EventArgs
    {
        /// <summary>
        /// Carries no data, since the event itself is the signal that the connection is gone.
        /// </summary>
        internal OmneoDanteNodeConnectionLostEventArgs()
        {
        }
    };

#if OMNEO_HOST_INTERFACE_022_COPY // 022's copy stays out: 020's OmneoHostInterface is built; OmneoDanteNode and its handler need the std natives
#pragma warning disable CA1001
    internal partial class OmneoDanteNodeEventHandler : IDisposable
#pragma warning restore CA1001
    {
        private bool m_bDisposed = false;

        [SecurityCritical]
#pragma warning disable CS0169
        private unsafe IOmneoDanteNodeEventHandler* m_native;
#pragma warning restore CS0169
        private Object m_parent;

        internal unsafe void InternalOnManualTxFlowCreated(ushort flowId, std.NativeRecord24Bytes09* destinationIpAddresses, std.NativeRecord24Bytes14* destinationPorts, std.NativeRecord24Bytes14* nrChannelsPerSlot, std.NativeRecord24Bytes14* channels)
        {
            // The parent is held as Object and checked by type on every callback. If the parent is
            // unset or of another type, the native event is dropped silently instead of throwing.
            HostInterface.Interfaces.OmneoDanteNode parent = m_parent as HostInterface.Interfaces.OmneoDanteNode;
            if (null != parent)
            {
                parent.OnManualTxFlowCreated(flowId, destinationIpAddresses, destinationPorts, nrChannelsPerSlot, channels);
            }
        }

        internal unsafe void InternalOnManualRxFlowCreated(ushort flowId, std.NativeRecord24Bytes09* destinationIpAddresses, std.NativeRecord24Bytes14* destinationPorts, std.NativeRecord24Bytes14* nrChannelsPerSlot, std.NativeRecord24Bytes14* channels)
        {
            HostInterface.Interfaces.OmneoDanteNode parent = m_parent as HostInterface.Interfaces.OmneoDanteNode;
            if (null != parent)
            {
                parent.OnManualRxFlowCreated(flowId, destinationIpAddresses, destinationPorts, nrChannelsPerSlot, channels);
            }
        }

        internal void InternalOnManualFlowDeleted(ushort flowId)
        {
            HostInterface.Interfaces.OmneoDanteNode parent = m_parent as HostInterface.Interfaces.OmneoDanteNode;
            if (null != parent)
            {
                parent.OnManualFlowDeleted(flowId);
            }
        }

        internal unsafe void InternalOnSubscriptionAdded(ushort receiveChannel, std.BlockElement* label)
        {
            HostInterface.Interfaces.OmneoDanteNode parent = m_parent as HostInterface.Interfaces.OmneoDanteNode;
            if (null != parent)
            {
                parent.OnSubscriptionAdded(receiveChannel, label);
            }
        }

        internal void InternalOnSubscriptionDeleted(ushort receiveChannel)
        {
            HostInterface.Interfaces.OmneoDanteNode parent = m_parent as HostInterface.Interfaces.OmneoDanteNode;
            if (null != parent)
            {
                parent.OnSubscriptionDeleted(receiveChannel);
            }
        }

        internal void InternalOnReceiveStatusChanged(ushort receiveChannel, global::ReceiverStatus status)
        {
            HostInterface.Interfaces.OmneoDanteNode parent = m_parent as HostInterface.Interfaces.OmneoDanteNode;
            if (null != parent)
            {
                parent.OnReceiveStatusChanged(receiveChannel, status);
            }
        }

        internal void InternalOnRxLatencyChanged(uint currentRxLatency)
        {
            HostInterface.Interfaces.OmneoDanteNode parent = m_parent as HostInterface.Interfaces.OmneoDanteNode;
            if (null != parent)
            {
                parent.OnRxLatencyChanged(currentRxLatency);
            }
        }

        internal void InternalOnConnectionLost()
        {
            HostInterface.Interfaces.OmneoDanteNode parent = m_parent as HostInterface.Interfaces.OmneoDanteNode;
            if (null != parent)
            {
                parent.OnConnectionLost();
            }
        }

        internal unsafe IOmneoDanteNodeEventHandler* Native
        {
            get { return m_native; }
        }

        #region IDisposable Support

#pragma warning disable CS0169
        [HandleProcessCorruptedStateExceptions]
#pragma warning restore CS0169
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)]bool disposing)
        {
            // An explicit Dispose releases native state at most once. Repeat calls only set the
            // flag again.
            if (disposing)
            {
                if (!m_bDisposed)
                {
                    dtor();
                }

                m_bDisposed = true;
            }
            else
            {
                dtor();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    };
#endif
}

#if OMNEO_HOST_INTERFACE_022_COPY // 022's copy stays out: 020's OmneoHostInterface is built; OmneoDanteNode and its handler need the std natives
namespace Ixdalin.Omneo.HostInterface.Interfaces
{
    /// <summary>
    /// Provide state and control of the Omneo network
    /// </summary>
#pragma warning disable CA1001
    public partial class OmneoDanteNode : IDisposable
#pragma warning restore CA1001
    {
        /// <summary>
        /// Represents the method that handles the OmneoDanteNodeManualTxFlowCreated event
        /// </summary>
        public event EventHandler<Events.OmneoDanteNodeManualTxFlowCreatedEventArgs> ManualTxFlowCreated;

        /// <summary>
        /// Represents the method that handles the OmneoDanteNodeManualRxFlowCreated event
        /// </summary>
        public event EventHandler<Events.OmneoDanteNodeManualRxFlowCreatedEventArgs> ManualRxFlowCreated;

        /// <summary>
        /// Represents the method that handles the OmneoDanteNodeManualFlowDeleted event
        /// </summary>
        public event EventHandler<Events.OmneoDanteNodeManualFlowDeletedEventArgs> ManualFlowDeleted;

        /// <summary>
        /// Represents the method that handles the OmneoDanteNodeSubscriptionAdded event
        /// </summary>
        public event EventHandler<Events.OmneoDanteNodeSubscriptionAddedEventArgs> SubscriptionAdded;

        /// <summary>
        /// Represents the method that handles the OmneoDanteNodeSubscriptionDeleted event
        /// </summary>
        public event EventHandler<Events.OmneoDanteNodeSubscriptionDeletedEventArgs> SubscriptionDeleted;

        /// <summary>
        /// Represents the method that handles the OmneoDanteNodeReceiveStatusChanged event
        /// </summary>
        public event EventHandler<Events.OmneoDanteNodeReceiveStatusChangedEventArgs> ReceiveStatusChanged;

        /// <summary>
        /// Represents the method that handles the OmneoDanteNodeRxLatencyChanged event
        /// </summary>
        public event EventHandler<Events.OmneoDanteNodeRxLatencyChangedEventArgs> RxLatencyChanged;

        /// <summary>
        /// Represents the method that handles the OmneoDanteNodeConnectionLost event
        /// </summary>
        public event EventHandler<Events.OmneoDanteNodeConnectionLostEventArgs> ConnectionLost;

        private Thread m_runThread = null;
        private bool m_bRunning = false;
        private bool m_bDisposed = false;

        [SecurityCritical]
#pragma warning disable CS0169
        private unsafe IOmneoDanteNode* m_native;
#pragma warning restore CS0169

        internal void OnManualFlowDeleted(ushort flowId)
        {
            // The delegate is copied to a local so that a subscriber removed on another thread
            // between the null check and the call cannot cause a null invocation.
            var handler = ManualFlowDeleted;
            if (null != handler)
            {
                var args = new Events.OmneoDanteNodeManualFlowDeletedEventArgs(flowId);
                handler(this, args);
            }
        }

        internal unsafe void OnSubscriptionAdded(ushort receiveChannel, std.BlockElement* label)
        {
            var handler = SubscriptionAdded;
            if (null != handler)
            {
                // The native label is converted only when someone is subscribed, so unobserved
                // events do no string work.
                string labelConverted = Module1.ConvertString(label);
                var args = new Events.OmneoDanteNodeSubscriptionAddedEventArgs(receiveChannel, labelConverted);
                handler(this, args);
            }
        }

        internal void OnSubscriptionDeleted(ushort receiveChannel)
        {
            var handler = SubscriptionDeleted;
            if (null != handler)
            {
                var args = new Events.OmneoDanteNodeSubscriptionDeletedEventArgs(receiveChannel);
                handler(this, args);
            }
        }

        internal void OnReceiveStatusChanged(ushort receiveChannel, global::ReceiverStatus status)
        {
            var handler = ReceiveStatusChanged;
            if (null != handler)
            {
                // The native status is cast to the managed ReceiverStatus by value. The two enums
                // must keep matching numeric values, or events will report the wrong status.
                var args = new Events.OmneoDanteNodeReceiveStatusChangedEventArgs(receiveChannel, (ReceiverStatus)status);
                handler(this, args);
            }
        }

        internal void OnRxLatencyChanged(uint currentRxLatency)
        {
            var handler = RxLatencyChanged;
            if (null != handler)
            {
                var args = new Events.OmneoDanteNodeRxLatencyChangedEventArgs(currentRxLatency);
                handler(this, args);
            }
        }

        internal void OnConnectionLost()
        {
            var handler = ConnectionLost;
            if (null != handler)
            {
                var args = new Events.OmneoDanteNodeConnectionLostEventArgs();
                handler(this, args);
            }
        }

        #region IDisposable Support

        private Events.OmneoDanteNodeEventHandler m_eventHandler;

#pragma warning disable CS0169
        [HandleProcessCorruptedStateExceptions]
#pragma warning restore CS0169
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)]bool disposing)
        {
            // Same pattern as the event handler: the disposed flag guards only the explicit path,
            // and SuppressFinalize prevents a second dtor from the finalizer.
            if (disposing)
            {
                if (!m_bDisposed)
                {
                    dtor();
                }

                m_bDisposed = true;
            }
            else
            {
                dtor();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        /// <summary>
        /// Each call starts a new thread and overwrites m_runThread without checking m_bRunning. It
        /// is meant to be paired with StopReceivingRemoteEvents.
        /// </summary>
        public void StartReceivingRemoteEvents()
        {
            m_bRunning = true;
            m_runThread = new Thread(RunOmneoDanteNode);
            m_runThread.Name = "OmneoDanteNodeRunThread";
            // As a background thread, the loop does not keep the process alive if Stop is never
            // called.
            m_runThread.IsBackground = true;
            m_runThread.Start(this);

        }
        /// <summary>
        /// Does nothing unless a start set m_bRunning, so calling it twice or before starting is
        /// harmless.
        /// </summary>
        public void StopReceivingRemoteEvents()
        {
            if (m_bRunning)
            {
                m_bRunning = false;
                // Waits at most five seconds for the loop to notice m_bRunning is false before
                // aborting it. The loop only checks the flag between native calls, so a
                // long-running native call can hold it past the timeout. Abort is used only after
                // that wait fails.
                if (!m_runThread.Join(5000))
                {
                    m_runThread.Abort();
                }
                m_runThread = null;
            }
        }
    };

    /// <summary>
    /// Monitors and controls status, settings and preferences for Omneo's Dante devices
    /// </summary>
#pragma warning disable CA1001
    public sealed class OmneoHostInterface : IDisposable
#pragma warning restore CA1001
    {
        /// <summary>
        /// Gets an object representing the singleton instance of OmneoHostInterface
        /// </summary>
        /// <returns>
        /// An OmneoHostInterface reference
        /// </returns>
        /// <remarks>
        /// </remarks>
        public static Interfaces.OmneoHostInterface Instance
        {
            get
            {
                // Lazy creation under a lock, so two threads calling at the same time share one
                // instance.
                lock (s_singletonLock)
                {
                    if (null == s_singleton)
                    {
                        s_singleton = new OmneoHostInterface();
                    }
                    return s_singleton;
                }
            }
        }

        /// <summary>
        /// Gets the default PSK identity as a string
        /// </summary>
        /// <returns>
        /// Returns the factory default Pre-Shared Key id as a string
        /// </returns>
        /// <remarks>
        /// </remarks>
        public static unsafe string DefaultPskIdentity
        {
            get { return Module1.ConvertString(Module1.Omneo_Host_Interface_DefaultPskIdentity()); }
        }

        /// <summary>
        /// Gets whether dante capability is active when the controller is in secure mode.
        /// </summary>
        /// <returns>
        /// Boolean value
        /// </returns>
        /// <remarks>
        /// </remarks>
        public static bool DanteEnabledWhenSecure
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return Module1.Omneo_Host_Interface_DanteEnabledWhenSecure(); }
        }

        /// <summary>
        /// Gets or sets the number of currently connected OCA controllers to update LED and overlay accordingly.
        /// </summary>
        /// <returns>
        /// ushort
        /// </returns>
        /// <remarks>
        /// </remarks>
        public static ushort NumberOfConnectedControllers
        {
            // Both accessors go straight to native state, and nothing is cached on the managed
            // side. The value drives the LED and overlay for connected OCA controllers.
            get { return Module1.Omneo_Host_Interface_get_NumberOfConnectedControllers(); }
            set { Module1.Omneo_Host_Interface_set_NumberOfConnectedControllers(value); }
        }

#pragma warning disable CS0169
        [HandleProcessCorruptedStateExceptions]
#pragma warning restore CS0169
        protected void Dispose([MarshalAs(UnmanagedType.U1)]bool disposing)
        {
            // Managed teardown runs only once. The thread is stopped before the native host
            // interface is destroyed, so RunOne never runs against a destroyed instance. Clearing
            // s_singleton makes the next Instance access build a fresh object.
            if (disposing)
            {
                if (!m_bDisposed)
                {
                    StopThread();
                    s_singleton = null;
                    Module1.Omneo_Host_Interface_Destroy();
                }

                m_bDisposed = true;
            }
            else
            {
                Module1.Omneo_Host_Interface_Destroy();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Gets the factory default PSK as a byte array
        /// </summary>
        /// <returns>
        /// Returns the factory default Pre-Shared Key as a byte array
        /// </returns>
        /// <remarks>
        /// </remarks>
        public static unsafe byte[] GetFactoryDefaultPsk()
        {
            byte[] returnValue;

            // The native size fixes the array length, and the copy reads exactly that many bytes
            // from the native buffer. A size of zero yields an empty array and copies nothing.
            ushort pskSize = Module1.Omneo_Host_Interface_DefaultPskKeySize();
            returnValue = new byte[pskSize];
            // Copying into a managed array gives the caller bytes that do not alias the native
            // buffer. Changing the returned array never touches the native key.
            Marshal.Copy((IntPtr)(void*)Module1.Omneo_Host_Interface_DefaultPskKey(), returnValue, 0, pskSize);

            return returnValue;
        }

        private static OmneoHostInterface s_singleton = null;

        private static readonly object s_singletonLock = new object();

        internal OmneoHostInterfaceFactory Factory
        {
            get { return m_factory; }
        }
        /// <summary>
        /// Private, so the only way to get an instance is through Instance. The thread is not
        /// started here.
        /// </summary>
        private OmneoHostInterface()
        {
            m_bDisposed = false;
            m_factory = null;
            m_runThread = null;
            m_bRunning = false;
        }
        private OmneoHostInterfaceFactory m_factory;
        private static unsafe void RunOmneoHostInterface(object obj)
        {
            var myInstance = obj as OmneoHostInterface;
            // If the flag was already cleared before the thread got scheduled, the thread exits
            // without calling native code at all.
            if (myInstance.m_bRunning)
            {
                do
                {
                    // Each pass hands one unit of native work to the host interface singleton. The
                    // 100 ms sleep caps the rate at about ten passes per second, which is also the
                    // worst-case delay in seeing the stop flag.
                    Module1.RunOne(Module1.Omneo_Host_Interface_GetInstance());
                    {
                        Thread.Sleep(100);
                    }
                } while (myInstance.m_bRunning);
            }

        }
        private void StartThread()
        {
            m_bRunning = true;
            m_runThread = new Thread(RunOmneoHostInterface);
            m_runThread.Name = "OmneoHostInterfaceRunThread";
            m_runThread.IsBackground = true;
            m_runThread.Start(this);
        }
        private void StopThread()
        {
            if (m_bRunning)
            {
                m_bRunning = false;

                // Same bounded shutdown as the node thread. The loop sleeps 100 ms between RunOne
                // calls, so a normal stop returns within one RunOne call plus one sleep. A RunOne
                // call that blocks longer than five seconds leads to Abort.
                if (!m_runThread.Join(5000))
                {
                    m_runThread.Abort();
                }
                m_runThread = null;
            }
        }
        private Thread m_runThread;
        private bool m_bRunning;
        private bool m_bDisposed;
    }
}
#endif
