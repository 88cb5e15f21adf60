/*
 * Carries OMNEO Dante network notifications from native code to managed subscribers. Four
 * EventArgs classes carry the payload of a flow event, either one flow or a dictionary of flows
 * keyed by OcaUint16; their base classes take the session, context, emitter and, for property
 * changes, the change type. The handler class exposes one public event per notification, a raise_
 * method that invokes each event, and internal InternalOn methods that take raw native arguments
 * and pass them on to matching On methods. Native resources are released once through DisposeOnce
 * on the Dispose path, and directly on the finalizer path.
 */
using Aes67UnmanagedInterface;
using OcaBasicUnmanagedTypes;
using OcaNativeInterface;
using Ocp1NativeInterface;
using OmneoNativeInterface;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.DataTypes.Network.Media;
using Oca.Occ.DataTypes.Worker;
using Oca.Occ.DataTypes.EventSubscription;
using Ixdalin.Omneo.DataTypes.Network;

namespace Ixdalin.Omneo.Events
{
	/// <summary>
	/// 'EventArgs' for 'DirectFlowsChanged'
	/// </summary>
	public partial class OmneoDirectFlowsChangedEventArgs : global::Oca.Occ.Proxies.Events.PropertyChangedEventArgs
	{
    /// <summary>
    /// Returns the dictionary handed to the constructor; entries are keyed by OcaUint16.
    /// </summary>
    public System.Collections.Generic.IDictionary<global::Oca.Occ.DataTypes.OcaUint16, global::Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteFlow> DirectFlows
		{
			get
			{
				return( m_directFlows );
			}
		}

		internal OmneoDirectFlowsChangedEventArgs( global::Oca.Occ.DataTypes.Framework.OcaSessionID sessionID , global::Oca.Occ.DataTypes.OcaBlob context , global::Oca.Occ.DataTypes.Framework.OcaONo emitterONo , global::System.Collections.Generic.IDictionary<global::Oca.Occ.DataTypes.OcaUint16, global::Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteFlow> flows , global::Oca.Occ.DataTypes.EventSubscription.OcaPropertyChangeType changeType ) : base( sessionID , context , emitterONo , changeType )
		{
			// Stores the caller's dictionary reference without copying it, so later changes made
			// through that reference are visible here.
			m_directFlows = flows;
		}
	}

	/// <summary>
	/// 'EventArgs' for 'ManualTxFlowDeleted'
	/// </summary>
	public partial class OmneoManualTxFlowDeletedEventArgs : global::Oca.Occ.Proxies.Events.OcaEventArgs
	{
    /// <summary>
    /// The flow passed at construction; it may be null if the creator passed null.
    /// </summary>
    public global::Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteFlow DeletedFlow
		{
			get
			{
				return( m_deletedFlow );
			}
		}

		internal OmneoManualTxFlowDeletedEventArgs( global::Oca.Occ.DataTypes.Framework.OcaSessionID sessionID , global::Oca.Occ.DataTypes.OcaBlob context , global::Oca.Occ.DataTypes.Framework.OcaONo emitterONo , global::Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteFlow deletedFlow ) : base( sessionID , context , emitterONo )
		{
			// Keeps the reference as given; the flow object is not copied.
			m_deletedFlow = deletedFlow;
		}
	}

	/// <summary>
	/// 'EventArgs' for 'ManualRxFlowAdded'
	/// </summary>
	public partial class OmneoManualRxFlowAddedEventArgs : global::Oca.Occ.Proxies.Events.OcaEventArgs
	{
    /// <summary>
    /// The flow passed at construction, returned as given.
    /// </summary>
    public global::Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteFlow AddedFlow
		{
			get
			{
				return( m_addedFlow );
			}
		}

		internal OmneoManualRxFlowAddedEventArgs( global::Oca.Occ.DataTypes.Framework.OcaSessionID sessionID , global::Oca.Occ.DataTypes.OcaBlob context , global::Oca.Occ.DataTypes.Framework.OcaONo emitterONo , global::Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteFlow addedFlow ) : base( sessionID , context , emitterONo )
		{
			// Stores the reference without copying the flow.
			m_addedFlow = addedFlow;
		}
	}

	/// <summary>
	/// 'EventArgs' for 'LocalFlowsChanged'
	/// </summary>
	public partial class OmneoLocalFlowsChangedEventArgs : global::Oca.Occ.Proxies.Events.PropertyChangedEventArgs
	{
    /// <summary>
    /// Local flows keyed by OcaUint16, exactly as passed to the constructor.
    /// </summary>
    public System.Collections.Generic.IDictionary<global::Oca.Occ.DataTypes.OcaUint16, global::Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteLocalFlow> LocalFlows
		{
			get
			{
				return( m_LocalFlows );
			}
		}

		internal OmneoLocalFlowsChangedEventArgs( global::Oca.Occ.DataTypes.Framework.OcaSessionID sessionID , global::Oca.Occ.DataTypes.OcaBlob context , global::Oca.Occ.DataTypes.Framework.OcaONo emitterONo , global::System.Collections.Generic.IDictionary<global::Oca.Occ.DataTypes.OcaUint16, global::Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteLocalFlow> flows , global::Oca.Occ.DataTypes.EventSubscription.OcaPropertyChangeType changeType ) : base( sessionID , context , emitterONo , changeType )
		{
			// The dictionary is shared with the caller, not copied.
			m_LocalFlows = flows;
		}
	}

	/// <summary>
	/// 'EventHandler' of class 'OmneoNetworkDante'
	/// </summary>
	public partial class OmneoNetworkDanteEventHandler : global::Oca.Occ.Proxies.Agents.Events.OcaNetworkDanteEventHandler
	{
    /// <summary>
    /// Guards managed disposal with m_bDisposed so ReleaseNativeResources runs only on the first
    /// call; later calls just set the flag again.
    /// </summary>
    private void DisposeOnce()
    {
      if( !m_bDisposed )
      {
        ReleaseNativeResources();
      }
      m_bDisposed = true;
    }

    //////////////////////////////////////////////////////////////////////////////////////////////
    // 'events'
    //////////////////////////////////////////////////////////////////////////////////////////////

    #region Events
    public event System.EventHandler<OmneoDirectFlowsChangedEventArgs> DirectFlowsChanged;

		/// <summary>
		/// Each raise_ method copies the event delegate to a local before the null check, so a
		/// subscriber removed between the check and the call cannot cause a null dereference; with
		/// no subscribers, nothing happens.
		/// </summary>
		[global::System.Runtime.CompilerServices.SpecialName]
		protected void raise_DirectFlowsChanged( System.Object value0, global::Ixdalin.Omneo.Events.OmneoDirectFlowsChangedEventArgs value1 )
		{
			// Reads the delegate once; every handler subscribed at that moment is invoked in
			// subscription order.
			global::System.EventHandler<global::Ixdalin.Omneo.Events.OmneoDirectFlowsChangedEventArgs> eventHandler = DirectFlowsChanged;
			if( null != eventHandler )
			{
				eventHandler( value0, value1 );
			}
		}

		/// <summary>
		/// The Rx and Tx frames-per-packet events share one EventArgs type, so subscribers tell
		/// them apart only by which event fired.
		/// </summary>
		public event System.EventHandler<global::Ixdalin.Omneo.Events.OmneoFramesPerPacketChangedEventArgs> RxFramesPerPacketChanged;

		[global::System.Runtime.CompilerServices.SpecialName]
		protected void raise_RxFramesPerPacketChanged( System.Object value0, global::Ixdalin.Omneo.Events.OmneoFramesPerPacketChangedEventArgs value1 )
		{
			// The delegate is copied to a local so the null check and the call see the same value.
			global::System.EventHandler<global::Ixdalin.Omneo.Events.OmneoFramesPerPacketChangedEventArgs> eventHandler = RxFramesPerPacketChanged;
			if( null != eventHandler )
			{
				eventHandler( value0, value1 );
			}
		}

		public event System.EventHandler<global::Ixdalin.Omneo.Events.OmneoFramesPerPacketChangedEventArgs> TxFramesPerPacketChanged;

		[global::System.Runtime.CompilerServices.SpecialName]
		protected void raise_TxFramesPerPacketChanged( System.Object value0, global::Ixdalin.Omneo.Events.OmneoFramesPerPacketChangedEventArgs value1 )
		{
			// Same snapshot pattern as the Rx variant.
			global::System.EventHandler<global::Ixdalin.Omneo.Events.OmneoFramesPerPacketChangedEventArgs> eventHandler = TxFramesPerPacketChanged;
			if( null != eventHandler )
			{
				eventHandler( value0, value1 );
			}
		}

		public event System.EventHandler<global::Ixdalin.Omneo.Events.OmneoLatencyChangedEventArgs> TxLatencyChanged;

		[global::System.Runtime.CompilerServices.SpecialName]
		protected void raise_TxLatencyChanged( System.Object value0, global::Ixdalin.Omneo.Events.OmneoLatencyChangedEventArgs value1 )
		{
			// Snapshots the delegate before testing and calling it.
			global::System.EventHandler<global::Ixdalin.Omneo.Events.OmneoLatencyChangedEventArgs> eventHandler = TxLatencyChanged;
			if( null != eventHandler )
			{
				eventHandler( value0, value1 );
			}
		}

		public event System.EventHandler<global::Ixdalin.Omneo.Events.OmneoReceiveErrorsChangedEventArgs> ReceiveErrors;

		[global::System.Runtime.CompilerServices.SpecialName]
		protected void raise_ReceiveErrors( System.Object value0, global::Ixdalin.Omneo.Events.OmneoReceiveErrorsChangedEventArgs value1 )
		{
			// The event is raised with the receive-errors EventArgs type; the snapshot avoids a
			// race with unsubscription.
			global::System.EventHandler<global::Ixdalin.Omneo.Events.OmneoReceiveErrorsChangedEventArgs> eventHandler = ReceiveErrors;
			if( null != eventHandler )
			{
				eventHandler( value0, value1 );
			}
		}

		public event System.EventHandler<global::Ixdalin.Omneo.Events.OmneoManualTxFlowDeletedEventArgs> ManualTxFlowDeleted;

		[global::System.Runtime.CompilerServices.SpecialName]
		protected void raise_ManualTxFlowDeleted( System.Object value0, global::Ixdalin.Omneo.Events.OmneoManualTxFlowDeletedEventArgs value1 )
		{
			// Snapshot, then invoke only when there is at least one subscriber.
			global::System.EventHandler<global::Ixdalin.Omneo.Events.OmneoManualTxFlowDeletedEventArgs> eventHandler = ManualTxFlowDeleted;
			if( null != eventHandler )
			{
				eventHandler( value0, value1 );
			}
		}

		public event System.EventHandler<global::Ixdalin.Omneo.Events.OmneoManualRxFlowAddedEventArgs> ManualRxFlowAdded;

		[global::System.Runtime.CompilerServices.SpecialName]
		protected void raise_ManualRxFlowAdded( System.Object value0, global::Ixdalin.Omneo.Events.OmneoManualRxFlowAddedEventArgs value1 )
		{
			// Same copy-then-check pattern; value0 is passed to handlers as the sender.
			global::System.EventHandler<global::Ixdalin.Omneo.Events.OmneoManualRxFlowAddedEventArgs> eventHandler = ManualRxFlowAdded;
			if( null != eventHandler )
			{
				eventHandler( value0, value1 );
			}
		}

		public event System.EventHandler<global::Ixdalin.Omneo.Events.OmneoLocalFlowsChangedEventArgs> LocalFlowsChanged;

		[global::System.Runtime.CompilerServices.SpecialName]
		protected void raise_LocalFlowsChanged( System.Object value0, global::Ixdalin.Omneo.Events.OmneoLocalFlowsChangedEventArgs value1 )
		{
			// Snapshot of the local-flows subscribers before invoking.
			global::System.EventHandler<global::Ixdalin.Omneo.Events.OmneoLocalFlowsChangedEventArgs> eventHandler = LocalFlowsChanged;
			if( null != eventHandler )
			{
				eventHandler( value0, value1 );
			}
		}

		public event System.EventHandler<global::Ixdalin.Omneo.Events.OmneoAudioLineInputMuxChangedEventArgs> AudioLineInputMuxChanged;

		[global::System.Runtime.CompilerServices.SpecialName]
		protected void raise_AudioLineInputMuxChanged( System.Object value0, global::Ixdalin.Omneo.Events.OmneoAudioLineInputMuxChangedEventArgs value1 )
		{
			// Invokes the mux subscribers through a local copy of the delegate.
			global::System.EventHandler<global::Ixdalin.Omneo.Events.OmneoAudioLineInputMuxChangedEventArgs> eventHandler = AudioLineInputMuxChanged;
			if( null != eventHandler )
			{
				eventHandler( value0, value1 );
			}
		}
    #endregion

    //////////////////////////////////////////////////////////////////////////////////////////////
    // look-up tables and 'delegates'
    //////////////////////////////////////////////////////////////////////////////////////////////

    #region Event handling auxiliary functions
    internal unsafe void InternalOnDirectFlowsChanged(global::System.UInt16 sessionID , global::OcaBlob* context , global::System.UInt32 emitterONo , global::TransferBlockTb* flows , global::OcaPropertyChangeType changeType )
		{
			// Forwards the native arguments unchanged; the pointers are not read here, so they
			// must stay valid until OnDirectFlowsChanged returns.
			OnDirectFlowsChanged( sessionID, context, emitterONo, flows, changeType );
		}

		internal unsafe void InternalOnRxFramesPerPacketChanged(global::System.UInt16 sessionID , global::OcaBlob* context , global::System.UInt32 emitterONo , global::System.UInt16 rxFramesPerPacket , global::OcaPropertyChangeType changeType )
		{
			// Passes the raw frame count and change type straight to OnRxFramesPerPacketChanged
			// without conversion.
			OnRxFramesPerPacketChanged( sessionID, context, emitterONo, rxFramesPerPacket, changeType );
		}

		internal unsafe void InternalOnTxFramesPerPacketChanged(global::System.UInt16 sessionID , global::OcaBlob* context , global::System.UInt32 emitterONo , global::System.UInt16 txFramesPerPacket , global::OcaPropertyChangeType changeType )
		{
			// Direct pass-through to OnTxFramesPerPacketChanged.
			OnTxFramesPerPacketChanged( sessionID, context, emitterONo, txFramesPerPacket, changeType );
		}

		internal unsafe void InternalOnTxLatencyChanged(global::System.UInt16 sessionID , global::OcaBlob* context , global::System.UInt32 emitterONo , float latency , global::OcaPropertyChangeType changeType )
		{
			// The latency arrives as a plain float and is forwarded unconverted.
			OnTxLatencyChanged( sessionID, context, emitterONo, latency, changeType );
		}

		internal unsafe void InternalOnReceiveErrors(global::System.UInt16 sessionID , global::OcaBlob* context , global::System.UInt32 emitterONo , global::ReceiveErrorsNative* receiveErrors )
		{
			// Forwards the native receive-errors pointer; it is not read in this method.
			OnReceiveErrors( sessionID, context, emitterONo, receiveErrors );
		}

		internal unsafe void InternalOnManualTxFlowDeleted(global::System.UInt16 sessionID , global::OcaBlob* context , global::System.UInt32 emitterONo , global::OmneoNetworkDanteFlow* deletedFlow )
		{
			// The native flow pointer is passed on as is; this method does not wrap it.
			OnManualTxFlowDeleted( sessionID, context, emitterONo, deletedFlow );
		}

		internal unsafe void InternalOnManualRxFlowAdded(global::System.UInt16 sessionID , global::OcaBlob* context , global::System.UInt32 emitterONo , global::OmneoNetworkDanteFlow* addedFlow )
		{
			// Same pass-through for the added flow pointer.
			OnManualRxFlowAdded( sessionID, context, emitterONo, addedFlow );
		}

		internal unsafe void InternalOnLocalFlowsChanged(global::System.UInt16 sessionID , global::OcaBlob* context , global::System.UInt32 emitterONo , global::TransferBlockTc* flows , global::OcaPropertyChangeType changeType )
		{
			// Forwards the native local-flows block pointer and the change type.
			OnLocalFlowsChanged( sessionID, context, emitterONo, flows, changeType );
		}

		internal unsafe void InternalOnAudioLineInputMuxChanged(global::System.UInt16 sessionID , global::OcaBlob* context , global::System.UInt32 emitterONo , global::OmneoAudioLineInputMux mux , global::OcaPropertyChangeType changeType )
		{
			// The mux value is passed by value to OnAudioLineInputMuxChanged.
			OnAudioLineInputMuxChanged( sessionID, context, emitterONo, mux, changeType );
		}
		#endregion

    //////////////////////////////////////////////////////////////////////////////////////////////
    // from 'global::System.IDisposable'
    //////////////////////////////////////////////////////////////////////////////////////////////

    #region IDispose implementation
    [global::System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
		protected override void Dispose( bool disposing )
		{
			// On the Dispose path, release goes through DisposeOnce so repeated calls do not
			// release native resources twice.
			if( disposing )
			{
				try
				{
					// disposal of managed resources
					DisposeOnce();
				}
				finally
				{
					// In finally so the base class is disposed even if the native release throws.
					base.Dispose( true );
				}
			}
			else
			{
				// The finalizer path calls ReleaseNativeResources directly, without reading or
				// setting m_bDisposed.
				try
				{
					// finalizer call: here only non-managed resources can be disposed!
					ReleaseNativeResources();
				}
				finally
				{
					// Passes false so the base class also limits itself to non-managed cleanup.
					base.Dispose( false );
				}
			}
		}
    #endregion
	}
}
