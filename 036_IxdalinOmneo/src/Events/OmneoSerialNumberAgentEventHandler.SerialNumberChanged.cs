namespace Ixdalin.Omneo.Events
{
    using Oca.Occ.DataTypes.EventSubscription;
    using Oca.Occ.DataTypes.Framework;

    /// <summary>
    /// Event data of a change of a device's serial number (no copy holds it)
    /// </summary>
    public class OmneoSerialNumberEventArgs : Oca.Occ.Proxies.Events.PropertyChangedEventArgs
    {
        private readonly Oca.Occ.DataTypes.OcaString m_serialNumber;

        /// <summary>
        /// The new serial number
        /// </summary>
        public Oca.Occ.DataTypes.OcaString SerialNumber
        {
            get { return m_serialNumber; }
        }

        internal OmneoSerialNumberEventArgs(OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, OcaONo emitterONo, Oca.Occ.DataTypes.OcaString serialNumber, OcaPropertyChangeType changeType)
            : base(sessionID, context, emitterONo, changeType)
        {
            m_serialNumber = serialNumber;
        }
    }

    /// <summary>
    /// The members of OmneoSerialNumberAgentEventHandler that no copy holds.
    /// </summary>
    public partial class OmneoSerialNumberAgentEventHandler
    {
        private bool m_bDisposed;

        private System.EventHandler<OmneoSerialNumberEventArgs> m_SerialNumberChanged;

        /// <summary>
        /// Converts the native notification into event data and raises SerialNumberChanged with this handler as sender.
        /// </summary>
        internal unsafe void OnSerialNumberChanged(ushort sessionID, global::OcaBlob* context, uint emitterONo, global::OcaString* serialNumber, OcaPropertyChangeType changeType)
        {
            raise_SerialNumberChanged(this, new OmneoSerialNumberEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo,
                Oca.Occ.DataTypes.OcaString.FromNative((System.IntPtr)serialNumber) ?? new Oca.Occ.DataTypes.OcaString(), changeType));
        }

        /// <summary>
        /// Releases the native part of the handler; this handler holds none.
        /// </summary>
        private void NativeDispose()
        {
        }
    }
}
