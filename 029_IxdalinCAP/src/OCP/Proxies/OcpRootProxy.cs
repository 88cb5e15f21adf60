/*
 * Base for proxies that address one object, named by a session ID and a target ONo. Commands go
 * through the OcpCommandHandlerController singleton with both identifiers attached. When event
 * registration is requested, the constructor sets up a native event handler and subscribes to
 * property-changed events. Explicit Dispose unsubscribes first, and both Dispose paths free native
 * state.
 */
using Ixdalin.CAP.OCP.Data;

using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Ixdalin.CAP.OCP.Proxies
{
	public partial class OcpRootProxy : IDisposable
	{
		#region EventArgs
		/// <summary>
		/// Shared base for proxy event args; wraps the raw session and emitter numbers in their
		/// typed forms.
		/// </summary>
		public class EventArgs: System.EventArgs
		{
			public SessionID SessionID
			{
				get { return m_sessionID; }
			}

			public OcpONo EmitterONo
			{
				get { return m_emitterONo; }
			}

			internal EventArgs(UInt16 sessionID, UInt32 emitterONo)
			{
				m_sessionID = (SessionID)sessionID;

				m_emitterONo = (OcpONo)emitterONo;
			}

			private SessionID m_sessionID;
			private OcpONo m_emitterONo;
		}
		#endregion

		#region Dispose
		~OcpRootProxy()
		{
			Dispose(false);
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

	  [HandleProcessCorruptedStateExceptions]
	  protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				// Unsubscribing happens only on explicit Dispose and before the native object is
				// destroyed; the finalizer path just destroys it.
				UnsubscribeEvent(PROPERTY_CHANGED_EVENT_ID);
				DestroyNativeObject();
			}
			else
			{
				DestroyNativeObject();
			}
		}
		#endregion

		#region Generic Methods
		/// <summary>
		/// Lock a device or subdevice.
		/// </summary>
		public OcpStatus Lock()
		{
		  // Goes to this proxy's own target in its session, and the native status is cast to
		  // OcpStatus.
		  return (OcpStatus)Interop.Interop.Lock(m_sessionID.op_Implicit(), m_targetONo.op_Implicit());
		}

		public OcpStatus EndUnlock(UInt32 handle)
		{
			return (OcpStatus)Interop.Interop.EndUnlock(handle);
		}
		#endregion

		#region Protected Helpers
		protected SessionID SessionID
		{
			get	{ return m_sessionID; }
		}

		protected unsafe OcpRootProxy(SessionID sessionID, OcpONo targetONo, bool registerEvents, bool createNativeEventHandler)
		{
			m_sessionID = sessionID;
			m_targetONo = targetONo;
			m_registerEvents = registerEvents;
			m_eventHandler = null;
			// InitializeEvents reads m_registerEvents and m_sessionID, so both must be assigned
			// before this call.
			InitializeEvents();
		}

		[return: MarshalAs(UnmanagedType.U1)]
		protected bool SendCommand(Data.OcpMethodID methodID, Byte[] inputParams)
		{
			// Each helper reads Instance on every call, so a call may create the controller if
			// none exists yet.
			return OcpCommandHandlerController.Instance.SendCommand(m_sessionID, m_targetONo, methodID, inputParams);
		}

		protected OcpStatus SendCommandWithResponse(Data.OcpMethodID methodID, Byte[] inputParams, out Byte[] outputParams)
		{
			return OcpCommandHandlerController.Instance.SendCommandWithResponse(m_sessionID, m_targetONo, methodID, inputParams, out outputParams);
		}

		[return: MarshalAs(UnmanagedType.U1)]
		protected bool BeginSendCommandWithResponse(Data.OcpMethodID methodID, Byte[] inputParams, IntPtr context, out UInt32 handle)
		{
			return OcpCommandHandlerController.Instance.BeginSendCommandWithResponse(m_sessionID, m_targetONo, methodID, inputParams, context, out handle);
		}

		protected OcpStatus EndSendCommandWithResponse(UInt32 handle, out Byte[] outputParams)
		{
			return OcpCommandHandlerController.Instance.EndSendCommandWithResponse(handle, out outputParams);
		}

		protected unsafe void SetEventHandler(global::OcpRootProxy.EventHandler* eventHandler)
		{
			if (m_registerEvents)
			{
				// Writes through m_eventHandler, so it relies on InitializeEvents having left a
				// non-null handler whenever m_registerEvents is true.
				m_eventHandler->eventHandler = eventHandler;
			}
		} 

		#region Events
		// Event IDs - used with Subcribe() / Unsubscribe()
		private static Data.OcpEventID PROPERTY_CHANGED_EVENT_ID
		{
			// Builds a new OcpEventID from this class's ClassID and event index 1 on every read.
			get { return new Data.OcpEventID(ClassID, 1); }
		}

		// Private event handling functions

		private unsafe void InitializeEvents()
		{
			if (m_registerEvents)
			{
				ProxyEventHandler* ptr = (ProxyEventHandler*)Interop.Interop.AllocateEventHandler(16);
			  bool bValid = false;
			  try
			  {
          if (ptr != null)
          {
            m_eventHandler = Interop.Interop.CreateEventHandler(ptr, m_sessionID.op_Implicit());
            // set to true only if everything above got executed completely
            bValid = true;
          }
          else
          {
            // A null allocation leaves no handler but still counts as valid, so nothing is deleted
            // and the subscription below still runs.
            m_eventHandler = null;
            bValid = true;
          }
        }
        finally
        {
          // bValid stays false only if CreateEventHandler throws; the allocation is then deleted
          // while the exception keeps propagating.
          if (!bValid)
          {
            // Failed to create instance. Delete to avoid memory leak.
            Interop.Interop.Delete(ptr);
          }
        }

				SubscribeEvent(PROPERTY_CHANGED_EVENT_ID);
			}
		} 
		#endregion

		#endregion

		#region Private data fields
		/// <summary>
		/// Session ID.
		/// </summary>
		private SessionID m_sessionID;

		/// <summary>
		/// Target ONo.
		/// </summary>
		private OcpONo m_targetONo;

		private bool m_registerEvents;

    /// <summary>
    /// Native event handler object.
    /// </summary>
    private unsafe ProxyEventHandler* m_eventHandler;
		#endregion
	}
}
