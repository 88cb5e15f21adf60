/*
 * Wraps a native command-handler controller as a process-wide managed object and relays its
 * callbacks as .NET events. Instance creates the controller on first access. Each command,
 * heartbeat and session call fetches the native pointer through GetCommandHandlerController and
 * forwards to it, casting native status codes to OcpStatus. Native responses and lost connections
 * enter through OnResponseReceived and OnConnectionLost, which wrap the raw values in event args
 * and raise ResponseReceived or ConnectionLost. Initialize registers the native connection-lost
 * delegate and Shutdown unregisters it, so the two are meant to be paired.
 */
using Ixdalin.CAP.OCP.Data;

using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Ixdalin.CAP.OCP
{
	/// <summary>
	/// Carries the handle and the raw context pointer reported with a response, storing the pointer
	/// as an IntPtr so handlers need no unsafe code.
	/// </summary>
	public class ResponseReceivedEventArgs: EventArgs
	{
		public uint Handle
		{
			get { return m_handle; }
		}

		public IntPtr Context
		{
			get { return m_context; }
		}

		internal unsafe ResponseReceivedEventArgs(uint handle, void* context)
		{
			m_handle = handle;
			IntPtr ptr = (IntPtr)context;
			m_context = ptr;
		}

		private uint m_handle;
		private IntPtr m_context;
	}

	/// <summary>
	/// Converts the raw ushort session number into a SessionID once, at construction.
	/// </summary>
	public class ConnectionLostEventArgs: EventArgs
	{
		public SessionID SessionID
		{
			get { return m_sessionID; }
		}

		internal ConnectionLostEventArgs(UInt16 sessionID)
		{
			m_sessionID = (SessionID)sessionID;
		}

		private SessionID m_sessionID;
	}

	public partial class OcpCommandHandlerController : OcpCommandHandler
	{
		#region ResponseReceived event
		public event EventHandler<ResponseReceivedEventArgs> ResponseReceived
		{
			// Synchronized accessors lock on the instance, so concurrent subscribers cannot lose
			// each other's Combine or Remove results.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				m_responseReceived = (EventHandler<ResponseReceivedEventArgs>)Delegate.Combine(m_responseReceived, value);
			}

			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				m_responseReceived = (EventHandler<ResponseReceivedEventArgs>)Delegate.Remove(m_responseReceived, value);
			}
		}

		protected void raise_ResponseReceived(object sender, ResponseReceivedEventArgs e)
		{
			// Copying the field first means a handler removed on another thread between the null
			// check and the call cannot make the invocation hit null.
			EventHandler<ResponseReceivedEventArgs> events = m_responseReceived;
			if (events != null)
			{
				events(sender, e);
			}
		}
		#endregion

		#region ConnectionLost event
		public event EventHandler<ConnectionLostEventArgs> ConnectionLost
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				m_connectionLost = (EventHandler<ConnectionLostEventArgs>)Delegate.Combine(m_connectionLost, value);
			}

			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				m_connectionLost = (EventHandler<ConnectionLostEventArgs>)Delegate.Remove(m_connectionLost, value);
			}
		}

		protected void raise_ConnectionLost(object sender, ConnectionLostEventArgs e)
		{
			EventHandler<ConnectionLostEventArgs> events = m_connectionLost;
			if (events != null)
			{
				events(sender, e);
			}
		}
		#endregion

		/// <summary>
		/// Created lazily on first read and reused until Dispose clears the static field; the next
		/// read after that builds a fresh controller.
		/// </summary>
		public static OcpCommandHandlerController Instance
		{
			get
			{
			  if (null == m_singletonController)
				{
				  m_singletonController = new OcpCommandHandlerController();
				}

			  return m_singletonController;
			}
		}

		#region Dispose
	  [HandleProcessCorruptedStateExceptions]
		protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				try
				{
					// Clearing the singleton before freeing native state stops Instance from
					// handing out this disposed object.
					m_singletonController = null;
					DestroyNativeObject();
				}
				finally
				{
					base.Dispose(true);
				}
			}
			else
			{
				try
				{
					DestroyNativeObject();
				}
				finally
				{
					base.Dispose(false);
				}
			}
		}
		#endregion

		/// <summary>
		/// Reads and writes go straight to the native controller, and no value is cached on the
		/// managed side.
		/// </summary>
		public unsafe UInt16 HeartbeatTime
		{
			get
			{
				global::OcpCommandHandlerController* native = GetCommandHandlerController();
				return native->get_HeartbeatTime();
			}

			set
			{
				global::OcpCommandHandlerController* native = GetCommandHandlerController();
				native->set_HeartbeatTime(value);
			}
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public override unsafe bool Initialize(UInt32 messageBufferSize)
		{
			bool bInitialized = base.Initialize(messageBufferSize);

			// Connect to ConnectionLost event.
			if (bInitialized)
			{
				// The native delegate is added only after the base initialization succeeded, so a
				// failed Initialize registers no callback.
				global::OcpCommandHandlerController* native = GetCommandHandlerController();
				native->add_ConnectionLost((global::OcpCommandHandlerController.IConnectionLostDelegate*)m_connectionLostDelegate);
			}

			return bInitialized;
		}

		public override unsafe void Shutdown()
		{
			global::OcpCommandHandlerController* native = GetCommandHandlerController();
			// Unregisters the connection-lost delegate before the base shutdown runs, the reverse
			// of the order used in Initialize.
			native->remove_ConnectionLost((global::OcpCommandHandlerController.IConnectionLostDelegate*)m_connectionLostDelegate);

			base.Shutdown();
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool Disconnect(SessionID sessionID)
		{
			global::OcpCommandHandlerController* native = GetCommandHandlerController();
			return native->Disconnect(sessionID.op_Implicit());
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool IsSessionIDValid(SessionID sessionID)
		{
			global::OcpCommandHandlerController* native = GetCommandHandlerController();
			return native->IsSessionIDValid(sessionID.op_Implicit());
		}

		[return: MarshalAs(UnmanagedType.U1)]
		internal unsafe bool SendCommand(
		  UInt16 sessionID,
      UInt32 targetONo,
      global::OcpMethodID* methodID,
			UInt32 handle)
		{
			global::OcpCommandHandlerController* native = GetCommandHandlerController();
			return native->SendCommand(sessionID, targetONo, methodID, handle);
		}

		internal unsafe OcpStatus SendCommandWithResponse(
      UInt16 sessionID,
      UInt32 targetONo,
      global::OcpMethodID* methodID,
			UInt32 handle,
			Byte** outputParameters,
			UInt16* outputParamSize)
		{
			global::OcpCommandHandlerController* native = GetCommandHandlerController();
			// The output pointer and size pointer go to the native call unchanged, and only the
			// returned status is converted to OcpStatus.
			return (OcpStatus)native->SendCommandWithResponse(sessionID, targetONo, methodID, handle, outputParameters, outputParamSize);
		}

		[return: MarshalAs(UnmanagedType.U1)]
		internal unsafe bool BeginSendCommandWithResponse(
      UInt16 sessionID,
      UInt32 targetONo,
      global::OcpMethodID* methodID,
			UInt32 handle,
			global::OcpCommandHandlerController.IAsyncDelegate* callback,
			void* context)
		{
			global::OcpCommandHandlerController* native = GetCommandHandlerController();
			// Passes the callback and the opaque context through unchanged; the handle identifies
			// the request, and EndSendCommandWithResponse takes that handle to fetch its output.
			return native->BeginSendCommandWithResponse(sessionID, targetONo, methodID, handle, callback, context);
		}

		internal unsafe OcpStatus EndSendCommandWithResponse(
			UInt32 handle,
			Byte** outputParameters,
			UInt16* outputParamSize)
		{
			global::OcpCommandHandlerController* native = GetCommandHandlerController();
			return (OcpStatus)native->EndSendCommandWithResponse(handle, outputParameters, outputParamSize);
		}

		protected override unsafe global::OcpCommandHandler* NativeObject
		{
			get
			{
				// Satisfies the base class by upcasting the controller pointer to the native
				// command-handler type.
				return (global::OcpCommandHandler*)GetCommandHandlerController();
			}
		}

		/// <summary>
		/// Called with raw native values; wraps them in event args and raises the event
		/// synchronously on the calling thread.
		/// </summary>
		internal unsafe void OnResponseReceived(UInt32 handle, void* context)
		{
			raise_ResponseReceived(this, new ResponseReceivedEventArgs(handle, context));
		}

	  internal void OnConnectionLost(UInt16 sessionID)
		{
			raise_ConnectionLost(this, new ConnectionLostEventArgs(sessionID));
	  }

		internal unsafe global::OcpCommandHandlerController.IAsyncDelegate* AsyncDelegate
		{
			// Exposes the stored async delegate pointer under the native interface type that
			// BeginSendCommandWithResponse takes.
			get { return (global::OcpCommandHandlerController.IAsyncDelegate*)m_asyncDelegate; }
		}

		internal unsafe Byte* GetCommandBuffer(UInt16 bufferSize, UInt32* handle)
		{
			global::OcpCommandHandlerController* native = GetCommandHandlerController();
			// Forwards the requested size and the handle pointer to the native controller and
			// returns its buffer pointer.
			return native->GetCommandBuffer(bufferSize, handle);
		}

		private EventHandler<ResponseReceivedEventArgs> m_responseReceived;
		private EventHandler<ConnectionLostEventArgs> m_connectionLost;
		private unsafe ControllerAsyncDelegate* m_asyncDelegate;
		private unsafe ControllerConnectionLostDelegate* m_connectionLostDelegate;

	  //
		// Singleton
	  //

		private static OcpCommandHandlerController m_singletonController = null; 
	}
}
