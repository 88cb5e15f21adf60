namespace Ixdalin.Omneo.Events {
	using Oca.Occ.DataTypes;
	using Oca.Occ.DataTypes.Framework;
	/// <summary>
	/// Event data of a terminal agent's command response (no copy holds it)
	/// </summary>
	public class OmneoTerminalEventArgs : Oca.Occ.Proxies.Events.OcaEventArgs {
		private readonly OcaString m_response;
		/// <summary>
		/// The response text
		/// </summary>
		public OcaString Response {
			get { return m_response; }
		}
		internal OmneoTerminalEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo, OcaString response)
			: base(sessionID, context, emitterONo) {
			m_response = response;
		}
	}
	/// <summary>
	/// The members of OmneoTerminalAgentEventHandler that no copy holds.
	/// </summary>
	public partial class OmneoTerminalAgentEventHandler {
		private bool m_bDisposed;
		/// <summary>
		/// Raises CommandResponse with the notification's data and this handler as sender.
		/// </summary>
		unsafe internal void OnCommandResponse(ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* response) {
			raise_CommandResponse(this, new OmneoTerminalEventArgs(sessionID, null == context ? new OcaBlob() : *context, emitterONo, null == response ? new OcaString() : *response));
		}
		/// <summary>
		/// Releases the native part of the handler; this handler holds none.
		/// </summary>
		private void NativeDispose() {
		}
	}
}
