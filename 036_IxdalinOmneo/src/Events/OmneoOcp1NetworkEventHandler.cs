/*
 * Bridges native OCP.1 callbacks to a managed CurrentDeviceTypeChanged event.
 * InternalOnCurrentDeviceTypeChanged passes the raw session ID, context pointer, emitter object
 * number, device type and change type on to OnCurrentDeviceTypeChanged.
 * raise_CurrentDeviceTypeChanged delivers event arguments to whoever subscribed through the
 * synchronized accessors. Disposal releases the native side before the base handler cleans up.
 */
namespace Ixdalin.Omneo.Events {
	using global::System;
	using global::System.Collections.Generic;
	using global::System.Collections.ObjectModel;
	using global::System.Runtime.CompilerServices;
	using global::System.Runtime.InteropServices;
	using global::Oca;
	using global::Oca.Ocp1;
	using global::Oca.Ocp1.Events;
	using Ixdalin.Omneo.DataTypes;
	using OcaPropertyChangeType = global::Oca.Occ.DataTypes.EventSubscription.OcaPropertyChangeType;
	public partial class OmneoOcp1NetworkEventHandler : Oca.Ocp1.Events.Ocp1NetworkEventHandler {
		private EventHandler<OmneoCurrentDeviceTypeChangedEventArgs> currentDeviceTypeChangedHandler;
		public event EventHandler<OmneoCurrentDeviceTypeChangedEventArgs> CurrentDeviceTypeChanged {
			// Synchronized locks on this instance, so concurrent add and remove calls cannot lose
			// each other's update to the combined delegate.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add {
				currentDeviceTypeChangedHandler = (global::System.EventHandler<Ixdalin.Omneo.Events.OmneoCurrentDeviceTypeChangedEventArgs>) global::System.Delegate.Combine(currentDeviceTypeChangedHandler, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove {
				currentDeviceTypeChangedHandler = (global::System.EventHandler<Ixdalin.Omneo.Events.OmneoCurrentDeviceTypeChangedEventArgs>) global::System.Delegate.Remove(currentDeviceTypeChangedHandler, value);
			}
		}
		[SpecialName]
		protected void raise_CurrentDeviceTypeChanged(object sender, OmneoCurrentDeviceTypeChangedEventArgs e) {
			// Reading the field once into a local means a remove on another thread, between the
			// null test and the call, cannot make the call hit null.
			EventHandler<OmneoCurrentDeviceTypeChangedEventArgs> ev_CurrentDeviceTypeChanged = currentDeviceTypeChangedHandler;
			if (ev_CurrentDeviceTypeChanged != null) {
				ev_CurrentDeviceTypeChanged(sender, e);
			}
		}
		unsafe internal void InternalOnCurrentDeviceTypeChanged(ushort sessionID, OcaBlob* context, uint emitterONo, OmneoDeviceType deviceType, OcaPropertyChangeType changeType) {
			OnCurrentDeviceTypeChanged(sessionID, context, emitterONo, deviceType, changeType);
		}
		private void DisposeInternal() {
			if (!this.m_bDisposed) {
				this.NativeDispose();
			}
			this.m_bDisposed = true;
		}
		[global::System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
		protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing) {
			// Explicit disposal goes through the flag-guarded DisposeInternal, while the finalizer
			// path calls NativeDispose directly; base.Dispose sits in finally so the base class
			// still cleans up if the native release throws.
			if (disposing) {
				try {
					this.DisposeInternal();
				} finally {
					base.Dispose(true);
				}
			} else {
				try {
					this.NativeDispose();
				} finally {
					base.Dispose(false);
				}
			}
		}
	}
}
