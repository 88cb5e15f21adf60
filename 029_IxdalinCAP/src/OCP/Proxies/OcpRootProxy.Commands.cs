/*
 * Sends root-object commands through the interop layer with the session and target object numbers:
 * Unlock either as a request answered later through the returned handle or as a blocking call that
 * returns the status. The event methods subscribe, unsubscribe and finally delete the native
 * handler held in m_eventHandler.
 */
using Ixdalin.CAP.OCP.Data;

using System;
using System.Runtime.InteropServices;

namespace Ixdalin.CAP.OCP.Proxies
{
	public partial class OcpRootProxy
	{
		/// <summary>
		/// Class of the root object (level 1).
		/// </summary>
		protected static Data.OcpClassID ClassID
		{
			// Each read constructs a new OcpClassID, whose constructor allocates native memory, so
			// the caller disposes it.
			get { return new Data.OcpClassID(1, 1); }
		}

		protected OcpONo TargetONo
		{
			get { return m_targetONo; }
		}

		/// <summary>
		/// Unlock, answered through OcpCommandHandlerController.ResponseReceived with the returned handle.
		/// </summary>
		[return: MarshalAs(UnmanagedType.U1)]
		public bool BeginUnlock(out UInt32 handle, IntPtr context)
		{
			return Interop.Interop.BeginUnlock(m_sessionID.op_Implicit(), m_targetONo.op_Implicit(), context, out handle);
		}

		public OcpStatus Unlock()
		{
			return (OcpStatus)Interop.Interop.Unlock(m_sessionID.op_Implicit(), m_targetONo.op_Implicit());
		}

		private unsafe void SubscribeEvent(Data.OcpEventID eventID)
		{
			if (null != m_eventHandler)
			{
				Interop.Interop.Subscribe(m_eventHandler);
			}
		}

		private unsafe void UnsubscribeEvent(Data.OcpEventID eventID)
		{
			if (m_registerEvents && null != m_eventHandler)
			{
				Interop.Interop.Unsubscribe(m_eventHandler);
			}
		}

		private unsafe void DestroyNativeObject()
		{
			if (null != m_eventHandler)
			{
				Interop.Interop.Delete(m_eventHandler);
				// Clearing the field makes later calls here and in both subscribe methods skip the
				// native handler.
				m_eventHandler = null;
			}
		}
	}
}
