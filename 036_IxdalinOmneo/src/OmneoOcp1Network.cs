/*
 * Adds two native-backed commands to the OCP.1 network. Each command casts its managed arguments
 * to native types and calls the native method on this object's Native pointer. It then maps the
 * native status back to OcaStatus by its byte value, so both status enums must share numbering.
 * Disposal follows the base pattern, releasing native state once before base cleanup.
 */
namespace Ixdalin.Omneo {
	using global::System;
	using global::System.Collections.Generic;
	using global::System.Collections.ObjectModel;
	using global::System.Runtime.InteropServices;
	using global::Oca;
	using global::Oca.Occ.DataTypes;
	using global::Oca.Occ.DataTypes.Framework;
	using global::Oca.Ocp1;
	using global::Oca.Ocp1.RemoteControlClasses;
	using Ixdalin.Omneo.DataTypes;
	public partial class OmneoOcp1Network : Oca.Ocp1.Ocp1Network {
		unsafe public OcaStatus ConfigureIpLogging(OcaUint8 logLevel, Ocp1NetworkAddress address) {
			if (null == address) {
				throw new global::System.ArgumentNullException("address");
			}
			#pragma warning disable 618
			global::Natives.OcaStatus result = Natives.Methods.methodOmneoOcp1Network_ConfigureIPLogging((global::Natives.OmneoOcp1Network*) this.Native, (byte) logLevel, address.op_Implicit());
			#pragma warning restore 618
			// Keeps address reachable until the native call has returned, so it cannot be
			// finalized while that call runs.
			GC.KeepAlive(address);
			return (OcaStatus) ((byte) result);
		}
		unsafe public OcaStatus SetCurrentDeviceType(OmneoDeviceType deviceType) {
			#pragma warning disable 618
			// The device type passes through by its numeric value, so the managed and native enums
			// must match.
			global::Natives.OcaStatus result = Natives.Methods.methodOmneoOcp1Network_SetCurrentDeviceType((global::Natives.OmneoOcp1Network*) this.Native, (global::Natives.OmneoDeviceType) deviceType);
			#pragma warning restore 618
			return (OcaStatus) ((byte) result);
		}
		private void DisposeInternal() {
			if (!this.m_bDisposed) {
				this.NativeDispose();
			}
			this.m_bDisposed = true;
		}
		[global::System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
		protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing) {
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
