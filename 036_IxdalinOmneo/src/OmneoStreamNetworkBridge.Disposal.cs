namespace Ixdalin.Omneo {
	/// <summary>
	/// The members of OmneoStreamNetworkBridge that no copy holds.
	/// </summary>
	public partial class OmneoStreamNetworkBridge {
		private bool m_bDisposed;
		/// <summary>
		/// Releases the native part of the bridge; this bridge holds none.
		/// </summary>
		private void NativeDispose() {
		}
	}
}
