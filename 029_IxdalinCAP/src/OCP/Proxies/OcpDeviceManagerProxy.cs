/*
 * Device-manager proxy that turns native state-change callbacks into a managed StateChanged event:
 * OnStateChanged builds StateChangedEventArgs and raises it to the current subscribers. On the
 * explicit path, Dispose first detaches any native event handler and then frees native state. Both
 * paths end in the base Dispose.
 */
using Ixdalin.CAP.OCP.Data;

using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Ixdalin.CAP.OCP.Proxies
{
	public partial class OcpDeviceManagerProxy : OcpManagerProxy
	{
		#region Class StateChangedArgs
		public class StateChangedEventArgs: OcpRootProxy.EventArgs
		{
			public OcpDeviceState State
			{
				get { return m_state; }
			}

			internal StateChangedEventArgs(UInt16 sessionID, UInt32 emitterONo, Byte state)
				: base(sessionID, emitterONo)
			{
				// The raw state byte is cast directly to OcpDeviceState, so an unknown byte yields
				// an unnamed enum value rather than an error.
				m_state = (OcpDeviceState)state;
			}

			private OcpDeviceState m_state;
		}
		#endregion

		#region StateChanged event
		public event EventHandler<StateChangedEventArgs> StateChanged
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				m_stateChanged = (EventHandler<StateChangedEventArgs>)Delegate.Combine(m_stateChanged, value);
			}

			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				m_stateChanged = (EventHandler<StateChangedEventArgs>)Delegate.Remove(m_stateChanged, value);
			}
		}

		protected void raise_StateChanged(object sender, StateChangedEventArgs e)
		{
			EventHandler<StateChangedEventArgs> events = m_stateChanged;
			if (events != null)
			{
				events(sender, e);
			}
		}
		#endregion

		#region Dispose
		[HandleProcessCorruptedStateExceptions]
		protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				try
				{
				  unsafe
				  {
					  // SetEventHandler(null) is called only when a native handler exists, and
					  // before DestroyNativeObject, so the handler is detached before native state
					  // is released.
					  if (null != m_eventHandler)
					  {
						  SetEventHandler(null);
					  }
				  }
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

		#region Events
		internal void OnStateChanged(UInt16 sessionID, UInt32 emitterONo, Byte state)
		{
			raise_StateChanged(this, new StateChangedEventArgs(sessionID, emitterONo, state));
		}
		#endregion

		private EventHandler<StateChangedEventArgs> m_stateChanged;
		private unsafe global::OcpDeviceManagerProxy.EventHandler* m_eventHandler;
	}
}
