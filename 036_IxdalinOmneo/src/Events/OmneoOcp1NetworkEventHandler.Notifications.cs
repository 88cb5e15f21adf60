namespace Ixdalin.Omneo.Events {
	using Ixdalin.Omneo.DataTypes;
	/// <summary>
	/// The members of OmneoOcp1NetworkEventHandler that no copy holds: the conversion of the native notification
	/// into event data, and the native release.
	/// </summary>
	public partial class OmneoOcp1NetworkEventHandler {
		private bool m_bDisposed;
		/// <summary>
		/// Converts the native notification into managed event data and raises CurrentDeviceTypeChanged with this
		/// handler as sender.
		/// </summary>
		unsafe internal void OnCurrentDeviceTypeChanged(ushort sessionID, global::OcaBlob* context, uint emitterONo, OmneoDeviceType deviceType, Oca.Occ.DataTypes.EventSubscription.OcaPropertyChangeType changeType) {
			raise_CurrentDeviceTypeChanged(this, new OmneoCurrentDeviceTypeChangedEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo, deviceType, changeType));
		}
		/// <summary>
		/// Releases the native part of the handler; this handler holds none.
		/// </summary>
		private void NativeDispose() {
		}
	}
}
