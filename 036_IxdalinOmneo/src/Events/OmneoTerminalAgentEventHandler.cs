/*
 * Bridges native terminal-agent callbacks to a managed CommandResponse event.
 * InternalOnCommandResponse forwards the session ID, context blob pointer, emitter object number
 * and response string pointer to OnCommandResponse. raise_CommandResponse hands event arguments to
 * subscribers registered through the synchronized accessors. Disposal frees native state before
 * the base agent handler.
 */
namespace Ixdalin.Omneo.Events {
	using global::System;
	using global::System.Collections.Generic;
	using global::System.Collections.ObjectModel;
	using global::System.Runtime.CompilerServices;
	using global::System.Runtime.InteropServices;
	using global::Oca;
	using global::Oca.Occ.Proxies.Agents.Events;
	using global::Oca.Occ.DataTypes;
	public partial class OmneoTerminalAgentEventHandler : Oca.Occ.Proxies.Agents.Events.OcaAgentEventHandler {
		private EventHandler<OmneoTerminalEventArgs> commandResponseHandler;
		public event EventHandler<OmneoTerminalEventArgs> CommandResponse {
			// Both accessors lock the instance, so a concurrent add and remove cannot overwrite
			// each other's combined delegate.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add {
				commandResponseHandler = (global::System.EventHandler<Ixdalin.Omneo.Events.OmneoTerminalEventArgs>) global::System.Delegate.Combine(commandResponseHandler, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove {
				commandResponseHandler = (global::System.EventHandler<Ixdalin.Omneo.Events.OmneoTerminalEventArgs>) global::System.Delegate.Remove(commandResponseHandler, value);
			}
		}
		[SpecialName]
		protected void raise_CommandResponse(object sender, OmneoTerminalEventArgs e) {
			// This is a snapshot of the field, so a handler removed after this read may still
			// receive this one call.
			EventHandler<OmneoTerminalEventArgs> ev_CommandResponse = commandResponseHandler;
			if (ev_CommandResponse != null) {
				ev_CommandResponse(sender, e);
			}
		}
		unsafe internal void InternalOnCommandResponse(ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* response) {
			OnCommandResponse(sessionID, context, emitterONo, response);
		}
		private void DisposeInternal() {
			if (!this.m_bDisposed) {
				this.NativeDispose();
			}
			this.m_bDisposed = true;
		}
		[global::System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
		protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing) {
			// When disposing explicitly the release is flag-guarded; from the finalizer it calls
			// NativeDispose directly. In both cases base.Dispose runs in finally regardless of how
			// the release went.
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
