namespace Ixdalin.Omneo {
	using global::System;
	using global::System.Collections.Generic;
	using global::Oca.Occ.DataTypes;
	using global::Oca.Occ.DataTypes.Framework;
	using global::Oca.Ocp1;
	using Ixdalin.Omneo.DataTypes;
	/// <summary>
	/// The constructor and native release of OmneoOcp1Network that no copy holds.
	/// </summary>
	public partial class OmneoOcp1Network {
		private bool m_bDisposed;
		/// <summary>
		/// Creates the OMNEO OCP.1 network object of this host on the given system interfaces; the first
		/// device type is the current one.
		/// </summary>
		unsafe public OmneoOcp1Network(OcaONo objectNumber, OcaBoolean lockable, List<Ocp1NetworkSystemInterfaceID> networkInterfaces, List<string> failsafeDirectories, OcaBoolean option, List<OmneoDeviceType> deviceTypes) {
			this.m_bDisposed = false;
			this.ObjectNumber = objectNumber;
			this.Lockable = lockable;
			global::Natives.OmneoOcp1Network* native = Natives.Methods.newOmneoOcp1Network();
			Natives.Methods.ctorOmneoOcp1Network(native, (uint) objectNumber, (bool) lockable, networkInterfaces.Count, failsafeDirectories.Count, (bool) option,
				(global::Natives.OmneoDeviceType) (0 < deviceTypes.Count ? deviceTypes[0] : OmneoDeviceType.Undefined));
			this.Native = (IntPtr) native;
		}
		/// <summary>
		/// Releases the native network object; the handle is cleared so it is released once.
		/// </summary>
		unsafe private void NativeDispose() {
			Natives.Methods.deleteOmneoOcp1Network((global::Natives.OmneoOcp1Network*) this.Native);
			this.Native = IntPtr.Zero;
		}
	}
}
