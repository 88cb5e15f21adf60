namespace Ixdalin.Omneo.Events
{
    using Oca.Occ.DataTypes.EventSubscription;
    using Oca.Occ.DataTypes.Framework;

    /// <summary>
    /// Event data of a change of a Dante media clock's subdomain name (no copy holds it)
    /// </summary>
    public class OmneoSubdomainNameChangedEventArgs : Oca.Occ.Proxies.Events.PropertyChangedEventArgs
    {
        private readonly Oca.Occ.DataTypes.OcaString m_subdomainName;

        /// <summary>
        /// The new subdomain name
        /// </summary>
        public Oca.Occ.DataTypes.OcaString SubdomainName
        {
            get { return m_subdomainName; }
        }

        internal OmneoSubdomainNameChangedEventArgs(OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, OcaONo emitterONo, Oca.Occ.DataTypes.OcaString subdomainName, OcaPropertyChangeType changeType)
            : base(sessionID, context, emitterONo, changeType)
        {
            m_subdomainName = subdomainName;
        }
    }

    /// <summary>
    /// The members of OmneoDanteMediaClockEventHandler that no copy holds.
    /// </summary>
    public partial class OmneoDanteMediaClockEventHandler
    {
        private bool m_bDisposed;

        private System.EventHandler<OmneoSubdomainNameChangedEventArgs> m_SubdomainNameChanged;

        /// <summary>
        /// Converts the native notification into event data and raises SubdomainNameChanged with this handler as sender.
        /// </summary>
        internal unsafe void OnSubdomainNameChanged(ushort sessionID, global::OcaBlob* context, uint emitterONo, global::OcaString* subdomainName, OcaPropertyChangeType changeType)
        {
            raise_SubdomainNameChanged(this, new OmneoSubdomainNameChangedEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo,
                Oca.Occ.DataTypes.OcaString.FromNative((System.IntPtr)subdomainName) ?? new Oca.Occ.DataTypes.OcaString(), changeType));
        }

        /// <summary>
        /// Releases the native part of the handler; this handler holds none.
        /// </summary>
        private void NativeDispose()
        {
        }
    }
}
