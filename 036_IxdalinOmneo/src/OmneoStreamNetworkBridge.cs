/*
 * Presents an OcaStreamNetwork surface for starting and stopping stream sending and receiving, in
 * single, secure and multi-channel forms. Each of these operations performs no work. It returns
 * OcaStatus.BadFormat and sets its out parameters to defaults, with null for the pin collections,
 * so callers must check the status before reading any output. The class owns native state and
 * implements the dispose pattern itself rather than through a base Dispose(bool). Dispose() runs
 * Dispose(true) and then suppresses finalization, while the finalizer runs Dispose(false).
 */
namespace Ixdalin.Omneo {
	using global::System;
	using global::System.Collections.Generic;
	using global::System.Collections.ObjectModel;
	using global::System.Runtime.InteropServices;
	using global::Oca;
	using global::Oca.Occ.ControlClasses.Agents;
	using global::Oca.Ocp1;
	using global::Oca.Occ.DataTypes;
	using global::Oca.Occ.DataTypes.Framework;
	using global::Oca.Occ.DataTypes.Framework.Errors;
	using global::Oca.Occ.DataTypes.Framework.Metadata;
	using global::Oca.Occ.DataTypes.Management;
	public partial class OmneoStreamNetworkBridge : Oca.Occ.ControlClasses.Agents.OcaStreamNetwork, global::System.IDisposable {
		public OcaStatus StartSending(Ocp1NetworkAddress receiverAddress, OcaONo channel, OcaUint8 pinIndex) { return OcaStatus.BadFormat; }
		public OcaStatus StartReceiving(Ocp1NetworkAddress senderAddress, OcaONo channel, out OcaUint8 pinIndex, out OcaUint16 port) { pinIndex = default(OcaUint8); port = default(OcaUint16); return OcaStatus.BadFormat; }
		public OcaStatus StopSending(Ocp1NetworkAddress receiverAddress, OcaONo channel) { return OcaStatus.BadFormat; }
		public OcaStatus StopReceiving(OcaONo channel) { return OcaStatus.BadFormat; }
		public OcaStatus StartSendingSecure(Ocp1NetworkAddress receiverAddress, OcaONo channel, OcaUint8 pinIndex, OcaBlobFixedLen securityKey) { return OcaStatus.BadFormat; }
		public OcaStatus StartReceivingSecure(Ocp1NetworkAddress senderAddress, OcaONo channel, OcaBlobFixedLen securityKey, out OcaUint8 pinIndex, out OcaUint16 port) { pinIndex = default(OcaUint8); port = default(OcaUint16); return OcaStatus.BadFormat; }
		public OcaStatus StartSendingMulti(Ocp1NetworkAddress receiverAddress, IList<OcaONo> channels, IList<OcaUint8> pins) { return OcaStatus.BadFormat; }
		public OcaStatus StartReceivingMulti(Ocp1NetworkAddress senderAddress, IList<OcaONo> channels, OcaBlobFixedLen securityKey, out ReadOnlyCollection<OcaUint8> pins, out OcaUint16 port) { pins = null; port = default(OcaUint16); return OcaStatus.BadFormat; }
		public OcaStatus StartReceivingMulti(Ocp1NetworkAddress senderAddress, IList<OcaONo> channels, out ReadOnlyCollection<OcaUint8> pins, out OcaUint16 port) { pins = null; port = default(OcaUint16); return OcaStatus.BadFormat; }
		public OcaStatus StartSendingSecureMulti(Ocp1NetworkAddress receiverAddress, IList<OcaONo> channels, IList<OcaUint8> pins, OcaBlobFixedLen securityKey) { return OcaStatus.BadFormat; }
		private void DisposeInternal() {
			if (!this.m_bDisposed) {
				this.NativeDispose();
			}
			this.m_bDisposed = true;
		}
		[global::System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing) {
			// Explicit disposal goes through the m_bDisposed guard, while the finalizer path calls
			// NativeDispose directly; no base Dispose is called here.
			if (disposing) {
				this.DisposeInternal();
			} else {
				this.NativeDispose();
			}
		}
		/// <summary>
		/// Backstop for instances whose Dispose() was not called; it passes false so that only
		/// native state is released.
		/// </summary>
		~OmneoStreamNetworkBridge() {
			this.Dispose(false);
		}
		public sealed override void Dispose() {
			// Calling SuppressFinalize after the native release means the finalizer will not run
			// Dispose(false) again on an object that is already disposed.
			this.Dispose(true);
			global::System.GC.SuppressFinalize(this);
		}
	}
}
