namespace Ixdalin.Omneo.Events {
	using Ixdalin.Omneo.DataTypes;
	using Oca.Occ.DataTypes;
	using Oca.Occ.DataTypes.EventSubscription;
	using Oca.Occ.DataTypes.Framework;
	/// <summary>
	/// Event data of a change of the current device type of an OMNEO OCP.1 network (no copy holds it)
	/// </summary>
	public class OmneoCurrentDeviceTypeChangedEventArgs : Oca.Occ.Proxies.Events.PropertyChangedEventArgs {
		private readonly OmneoDeviceType m_currentDeviceType;
		/// <summary>
		/// The new current device type
		/// </summary>
		public OmneoDeviceType CurrentDeviceType {
			get { return m_currentDeviceType; }
		}
		internal OmneoCurrentDeviceTypeChangedEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo, OmneoDeviceType currentDeviceType, OcaPropertyChangeType changeType)
			: base(sessionID, context, emitterONo, changeType) {
			m_currentDeviceType = currentDeviceType;
		}
	}
}
