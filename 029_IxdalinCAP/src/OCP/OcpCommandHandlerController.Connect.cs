/*
 * Wraps a natively allocated command handler controller and forwards each public call to it. The
 * constructor allocates the native block and two callback structs whose Callback fields hold
 * GCHandles to managed delegates. Command parameters are first copied into a native command
 * buffer, and the handle it returns identifies the command in the send, begin and end calls.
 * Native output comes back as a byte pointer and length that TakeOutput copies into a managed
 * array and frees. Every native access goes through GetCommandHandlerController, which throws once
 * DestroyNativeObject has cleared the pointer.
 */
using Ixdalin.CAP.OCP.Data;
using Ixdalin.CAP.OCP.IBonjourServices;

using System;
using System.Runtime.InteropServices;

namespace Ixdalin.CAP.OCP
{
	public partial class OcpCommandHandlerController
	{
		private unsafe OcpCommandHandlerController()
		{
			// AllocHGlobal returns uninitialized memory, so State is zeroed explicitly right after
			// allocation.
			m_native = (global::OcpCommandHandlerController*)Marshal.AllocHGlobal(sizeof(global::OcpCommandHandlerController));
			m_native->State = IntPtr.Zero;

			Action<uint, IntPtr> onResponse = (handle, context) => OnResponseReceived(handle, (void*)context);
			m_asyncDelegate = (ControllerAsyncDelegate*)Marshal.AllocHGlobal(sizeof(ControllerAsyncDelegate));
			// GCHandle.Alloc keeps the lambda reachable while native code holds only the IntPtr
			// form of the handle; the handle lives until it is freed explicitly.
			m_asyncDelegate->Base.Callback = GCHandle.ToIntPtr(GCHandle.Alloc(onResponse));
			m_native->set_AsyncDelegate(AsyncDelegate);

			Action<ushort> onLost = OnConnectionLost;
			m_connectionLostDelegate = (ControllerConnectionLostDelegate*)Marshal.AllocHGlobal(sizeof(ControllerConnectionLostDelegate));
			m_connectionLostDelegate->Base.Callback = GCHandle.ToIntPtr(GCHandle.Alloc(onLost));
		}

		~OcpCommandHandlerController()
		{
			// Passing false marks this as the finalizer path rather than an explicit dispose.
			Dispose(false);
		}

		/// <summary>
		/// Opens a session with the OCP device at host and port; secure uses TLS with the PSK set by SetPskKey and the
		/// given PSK identity. INVALID if the device does not answer or refuses the key.
		/// </summary>
		public unsafe SessionID Connect(string host, UInt16 port, bool secure, string pskIdentity, IServiceBrowser serviceBrowser)
		{
			global::OcpCommandHandlerController* native = GetCommandHandlerController();
			UInt16 id = native->Connect(host, port, secure, pskIdentity);
			return (SessionID)id;
		}

		/// <summary>
		/// Connect with the native stack's default OCP PSK identity; every caller passes false for reserved.
		/// </summary>
		public unsafe SessionID Connect(string host, UInt16 port, bool secure, bool reserved, IServiceBrowser serviceBrowser)
		{
			global::OcpCommandHandlerController* native = GetCommandHandlerController();
			// Reads the default identity from the native controller and delegates to the overload
			// that takes an explicit PSK identity.
			return Connect(host, port, secure, native->get_DefaultPskIdentity(), serviceBrowser);
		}

		/// <summary>
		/// Sets the pre-shared key of secure connections; false for an empty key.
		/// </summary>
		public unsafe bool SetPskKey(Byte[] key)
		{
			global::OcpCommandHandlerController* native = GetCommandHandlerController();
			return native->SetPskKey(key);
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool SendCommand(SessionID sessionID, OcpONo targetONo, Data.OcpMethodID methodID, Byte[] inputParams)
		{
			// The parameters are staged in a native buffer first; the native send receives the
			// buffer handle, not the array.
			UInt32 handle = CopyToCommandBuffer(inputParams);
			return SendCommand(sessionID.op_Implicit(), targetONo.op_Implicit(), methodID.op_Implicit(), handle);
		}

		public unsafe OcpStatus SendCommandWithResponse(SessionID sessionID, OcpONo targetONo, Data.OcpMethodID methodID, Byte[] inputParams, out Byte[] outputParams)
		{
			UInt32 handle = CopyToCommandBuffer(inputParams);
			Byte* output = null;
			UInt16 size = 0;
			// The native call writes an output pointer and its length into the two locals, which
			// TakeOutput then consumes.
			OcpStatus status = SendCommandWithResponse(sessionID.op_Implicit(), targetONo.op_Implicit(), methodID.op_Implicit(), handle, &output, &size);
			outputParams = TakeOutput(output, size);
			return status;
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool BeginSendCommandWithResponse(SessionID sessionID, OcpONo targetONo, Data.OcpMethodID methodID, Byte[] inputParams, IntPtr context, out UInt32 handle)
		{
			handle = CopyToCommandBuffer(inputParams);
			// The handle goes back to the caller for the later EndSendCommandWithResponse call;
			// context is passed through unchanged.
			return BeginSendCommandWithResponse(sessionID.op_Implicit(), targetONo.op_Implicit(), methodID.op_Implicit(), handle, AsyncDelegate, (void*)context);
		}

		public unsafe OcpStatus EndSendCommandWithResponse(UInt32 handle, out Byte[] outputParams)
		{
			Byte* output = null;
			UInt16 size = 0;
			OcpStatus status = EndSendCommandWithResponse(handle, &output, &size);
			outputParams = TakeOutput(output, size);
			return status;
		}

		private unsafe UInt32 CopyToCommandBuffer(Byte[] inputParams)
		{
			// Null parameters become an empty array, so a zero-length command buffer is requested
			// and nothing is copied.
			inputParams = inputParams ?? new Byte[0];
			UInt32 handle = 0;
			Byte* buffer = GetCommandBuffer((UInt16)inputParams.Length, &handle);
			Marshal.Copy(inputParams, 0, (IntPtr)buffer, inputParams.Length);
			return handle;
		}

		private static unsafe Byte[] TakeOutput(Byte* output, UInt16 size)
		{
			// The array is sized from size even when output is null, so a null pointer with size 3
			// yields three zero bytes and size 0 yields an empty array.
			Byte[] result = new Byte[size];
			if (null != output)
			{
				Marshal.Copy((IntPtr)output, result, 0, size);
				// The native output is freed here after copying, so this method takes ownership of
				// the pointer it is given.
				Marshal.FreeHGlobal((IntPtr)output);
			}
			return result;
		}

		private unsafe global::OcpCommandHandlerController* GetCommandHandlerController()
		{
			if (null == m_native)
			{
				// Raised for any call made after DestroyNativeObject has set m_native to null.
				throw new ObjectDisposedException("OcpCommandHandlerController");
			}
			return m_native;
		}

		private unsafe void DestroyNativeObject()
		{
			if (null != m_native)
			{
				Marshal.FreeHGlobal((IntPtr)m_native);
				// Clearing the pointer makes a second call a no-op and makes later native access
				// throw ObjectDisposedException.
				m_native = null;
			}
		}

		private unsafe global::OcpCommandHandlerController* m_native;
	}
}
