/*
 * Controls an OMNEO network signal channel bridge through calls into native helper functions. Each
 * method casts the inherited Native handle to the native bridge type and passes any address or
 * string argument through its raw pointer. It then calls GC.KeepAlive on the arguments and on
 * this, so no finalizer can free their native memory before the call returns, and converts the
 * native result to its OCA type. Sending and receiving each have a start and a stop call. Disposal
 * releases native resources once on the Dispose path and directly from the finalizer.
 */
using Aes67UnmanagedInterface;
using OcaBasicUnmanagedTypes;
using OcaNativeInterface;
using Ocp1NativeInterface;
using OmneoNativeInterface;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.Proxies.Framework;
using Oca.Occ.Proxies.Events;
using Oca.Occ.ControlClasses.Workers.Networking;
using Oca.Occ.DataTypes.Workers.Networking;
using Oca.Ocp1;

namespace Ixdalin.Omneo
{
  //////////////////////////////////////////////////////////////////////////////////////////////
  // OmneoNetworkSignalChannelBridge
  //////////////////////////////////////////////////////////////////////////////////////////////

  public partial class OmneoNetworkSignalChannelBridge : global::Oca.Occ.ControlClasses.Workers.Networking.OcaNetworkSignalChannel, global::System.IDisposable
  {
    /// <summary>
    /// m_bDisposed ensures an explicit Dispose releases native resources only the first time.
    /// </summary>
    private void DisposeOnce()
    {
      if( !m_bDisposed )
      {
        ReleaseNativeResources();
      }
      m_bDisposed = true;
    }

    #region Methods
    /// <summary>
    /// host must be non-null; its native address pointer is borrowed for the duration of the call
    /// only.
    /// </summary>
    public unsafe global::Oca.Occ.DataTypes.Framework.OcaStatus StartSending(global::Oca.Ocp1.Ocp1NetworkAddress host , global::Oca.Occ.DataTypes.OcaUint8 pinIndex )
		{
			if( null == (object) host )
			{
				throw new System.ArgumentNullException( "host" );
			}

			// pinIndex is narrowed to byte for the native call; the native status is returned cast
			// to the managed OcaStatus.
			global::OcaStatus return__ = global::NativeHelper_OmneoNetworkSignalChannelBridge.OmneoNetworkSignalChannelBridge_StartSending( ( global::OmneoNetworkSignalChannelBridge* ) Native, ( global::Ocp1NetworkAddress* ) host.op_Implicit(), ( byte ) pinIndex );

			// Both objects stay reachable until here, so neither the host's nor the bridge's
			// native memory can be finalized while the native call runs.
			global::System.GC.KeepAlive( host );
			global::System.GC.KeepAlive( this );

			return( (global::Oca.Occ.DataTypes.Framework.OcaStatus) return__ );
		}

	  /// <summary>
	  /// Like StartSending, but the port is also passed, narrowed to ushort.
	  /// </summary>
	  public unsafe global::Oca.Occ.DataTypes.Framework.OcaStatus StartReceiving(global::Oca.Ocp1.Ocp1NetworkAddress host , global::Oca.Occ.DataTypes.OcaUint16 port , global::Oca.Occ.DataTypes.OcaUint8 pinIndex )
		{
			if( null == (object) host )
			{
				throw new System.ArgumentNullException( "host" );
			}

			// The native helper receives the bridge handle, the host pointer, the port and the pin
			// index in that order.
			global::OcaStatus return__ = global::NativeHelper_OmneoNetworkSignalChannelBridge.OmneoNetworkSignalChannelBridge_StartReceiving( ( global::OmneoNetworkSignalChannelBridge* ) Native, ( global::Ocp1NetworkAddress* ) host.op_Implicit(), ( ushort ) port, ( byte ) pinIndex );

			global::System.GC.KeepAlive( host );
			global::System.GC.KeepAlive( this );

			return( (global::Oca.Occ.DataTypes.Framework.OcaStatus) return__ );
		}

	  /// <summary>
	  /// Only the host is needed to stop sending; null is rejected before any native call is made.
	  /// </summary>
	  public unsafe global::Oca.Occ.DataTypes.Framework.OcaStatus StopSending(global::Oca.Ocp1.Ocp1NetworkAddress host )
		{
			if( null == (object) host )
			{
				throw new System.ArgumentNullException( "host" );
			}

			global::OcaStatus return__ = global::NativeHelper_OmneoNetworkSignalChannelBridge.OmneoNetworkSignalChannelBridge_StopSending( ( global::OmneoNetworkSignalChannelBridge* ) Native, ( global::Ocp1NetworkAddress* ) host.op_Implicit() );

			global::System.GC.KeepAlive( host );
			global::System.GC.KeepAlive( this );

			return( (global::Oca.Occ.DataTypes.Framework.OcaStatus) return__ );
		}
  
    /// <summary>
    /// Takes no arguments, so only the bridge itself has to be kept alive.
    /// </summary>
    public unsafe global::Oca.Occ.DataTypes.Framework.OcaStatus StopReceiving()
		  {
			  global::OcaStatus return__   = global::NativeHelper_OmneoNetworkSignalChannelBridge.OmneoNetworkSignalChannelBridge_StopReceiving( ( global::OmneoNetworkSignalChannelBridge* ) Native );

			  global::System.GC.KeepAlive( this );

			  return( (global::Oca.Occ.DataTypes.Framework.OcaStatus) return__ );
		  }

      /// <summary>
      /// The overload without arguments maps to the native IsConnectedTo1 helper.
      /// </summary>
      public unsafe global::Oca.Occ.DataTypes.OcaBoolean IsConnectedTo()
		  {
        // The native bool is wrapped in OcaBoolean on return.
        global::System.Boolean return__   = global::NativeHelper_OmneoNetworkSignalChannelBridge.OmneoNetworkSignalChannelBridge_IsConnectedTo1( ( global::OmneoNetworkSignalChannelBridge* ) Native );

			  global::System.GC.KeepAlive( this );

			  return( (global::Oca.Occ.DataTypes.OcaBoolean) return__ );
		  }

      /// <summary>
      /// The string overload maps to IsConnectedTo2 and passes the native pointer of the OcaString.
      /// </summary>
      public unsafe global::Oca.Occ.DataTypes.OcaBoolean IsConnectedTo( global::Oca.Occ.DataTypes.OcaString host )
		  {
			  if( null == (object) host )
			  {
				  throw new System.ArgumentNullException( "host" );
			  }

        global::System.Boolean return__   = global::NativeHelper_OmneoNetworkSignalChannelBridge.OmneoNetworkSignalChannelBridge_IsConnectedTo2( ( global::OmneoNetworkSignalChannelBridge* ) Native, ( global::OcaString* ) host.op_Implicit() );

			  // Keeps the string alive until the native call that uses its pointer has returned.
			  global::System.GC.KeepAlive( host );
			  global::System.GC.KeepAlive( this );

			  return( (global::Oca.Occ.DataTypes.OcaBoolean) return__ );
		  }
		#endregion

    //////////////////////////////////////////////////////////////////////////////////////////////
    // from 'System.IDisposable'
    //////////////////////////////////////////////////////////////////////////////////////////////

    #region IDisposable implementation

    [global::System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
		protected virtual void Dispose( bool disposing )
		{
			// An explicit Dispose goes through the once-only guard; the finalizer branch releases
			// directly.
			if( disposing )
			{
				DisposeOnce();
			}
			else
			{
				// non-managed cleanup
				ReleaseNativeResources();
			}
		}

	  /// <summary>
	  /// Runs only if Dispose() was not called, because Dispose() suppresses finalization.
	  /// </summary>
	  ~OmneoNetworkSignalChannelBridge()
	  {
		  Dispose( false );
	  }
	
	  /// <summary>
	  /// Overrides the base Dispose, so every caller of Dispose on this object goes through this
	  /// cleanup path.
	  /// </summary>
	  public override sealed void Dispose()
	  {
		  // call individual dispose() method, implementing specific deconstruction process
		  // pass indication of a standard disposal process
		  Dispose( true );

		  // Called after cleanup so the finalizer does not run for an object that is already
		  // released.
		  global::System.GC.SuppressFinalize( this );
	  }
    #endregion
  }
}
