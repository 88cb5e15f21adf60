/*
 * Handles events for the OMNEO network signal channel bridge. It exposes one public event for
 * changes to the bridge's connections, with a raise_ method that invokes it. An internal entry
 * point takes the raw native arguments and passes them to OnBridgeConnectionsChanged. Disposal
 * follows the same two paths as the other handlers: on the Dispose path, native resources are
 * released once through DisposeOnce; on the finalizer path, ReleaseNativeResources is called
 * directly.
 */
using Aes67UnmanagedInterface;
using OcaBasicUnmanagedTypes;
using OcaNativeInterface;
using Ocp1NativeInterface;
using OmneoNativeInterface;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.DataTypes.Workers.Networking;
using Oca.Occ.DataTypes.Network.Media;
using Oca.Occ.DataTypes.EventSubscription;
using Oca.Occ.Proxies.Workers.Networking.Events;
using Oca.Ocp1;

namespace Ixdalin.Omneo.Events
{
  /// <summary>
  /// 'EventHandler' of class 'OmneoNetworkSignalChannelBridge'
  /// </summary>
  public partial class OmneoNetworkSignalChannelBridgeEventHandler : global::Oca.Occ.Proxies.Workers.Networking.Events.OcaNetworkSignalChannelEventHandler
  {
    /// <summary>
    /// m_bDisposed makes repeated managed disposal release native resources only once.
    /// </summary>
    private void DisposeOnce()
    {
      if (!m_bDisposed)
      {
        ReleaseNativeResources();
      }
      m_bDisposed = true;
    }

    //////////////////////////////////////////////////////////////////////////////////////////////
    // 'events'
    //////////////////////////////////////////////////////////////////////////////////////////////

    #region Events
    public event System.EventHandler<global::Ixdalin.Omneo.Events.OmneoNetworkSignalChannelBridgeConnectedBridgesChangedEventArgs> BridgeConnectionsChanged;

    [global::System.Runtime.CompilerServices.SpecialName]
    protected void raise_BridgeConnectionsChanged(System.Object value0, global::Ixdalin.Omneo.Events.OmneoNetworkSignalChannelBridgeConnectedBridgesChangedEventArgs value1)
    {
      // Copying the delegate first keeps the null check and the call consistent if a subscriber is
      // removed in between.
      global::System.EventHandler<global::Ixdalin.Omneo.Events.OmneoNetworkSignalChannelBridgeConnectedBridgesChangedEventArgs> eventHandler = BridgeConnectionsChanged;
      if (null != eventHandler)
      {
        eventHandler(value0, value1);
      }
    }
    #endregion

    //////////////////////////////////////////////////////////////////////////////////////////////
    // look-up tables and 'delegates'
    //////////////////////////////////////////////////////////////////////////////////////////////

    #region Event handling auxiliary functions
    internal unsafe void InternalOnBridgeConnectionsChanged(global::System.UInt16 sessionID, global::OcaBlob* context, global::System.UInt32 emitterONo, global::DeviceBlockOd* encodings, global::OcaPropertyChangeType changeType)
    {
      // Forwards the native block pointer without reading it, so it must stay valid until
      // OnBridgeConnectionsChanged returns.
      OnBridgeConnectionsChanged(sessionID, context, emitterONo, encodings, changeType);
    }
    #endregion

    //////////////////////////////////////////////////////////////////////////////////////////////
    // from 'global::System.IDisposable'
    //////////////////////////////////////////////////////////////////////////////////////////////

    #region IDispose implementation
    [global::System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
    protected override void Dispose(bool disposing)
    {
      // Dispose path: managed and native cleanup through the once-only guard.
      if (disposing)
      {
        try
        {
          // disposal of managed resources
          DisposeOnce();
        }
        finally
        {
          // Runs even if the release throws, so the base handler is always torn down.
          base.Dispose(true);
        }
      }
      else
      {
        // Finalizer path: m_bDisposed is neither checked nor set here.
        try
        {
          // finalizer call: here only non-managed resources can be disposed!
          ReleaseNativeResources();
        }
        finally
        {
          // The base class is told this is finalization and should skip managed cleanup.
          base.Dispose(false);
        }
      }
    }
    #endregion
  }
}
