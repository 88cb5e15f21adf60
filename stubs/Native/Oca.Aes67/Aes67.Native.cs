// Stand-in for the native half of Oca.Aes67 (042): the native objects behind the AES67 service id, media stream
// parameters, network, construction parameters and network event handler wrappers.
namespace Oca.Aes67.DataTypes
{
    public sealed unsafe partial class OcaMediaTransportNetworkAes67ServiceID
    {
        private global::OcaMediaTransportNetworkAes67ServiceID* m_native;

        private OcaMediaTransportNetworkAes67ServiceID(global::OcaMediaTransportNetworkAes67ServiceID* value)
        {
            m_native = (global::OcaMediaTransportNetworkAes67ServiceID*)Module1.@new((uint)sizeof(global::OcaMediaTransportNetworkAes67ServiceID));
            Module1.ConstructServiceID(m_native, value);
        }

        ~OcaMediaTransportNetworkAes67ServiceID() { Dispose(false); }

        /// <summary>AES67 service (stream) name.</summary>
        public Oca.Occ.DataTypes.OcaString ServiceName =>
            Stubs.Native.Ocp1.Natives.State<Stubs.Native.Aes67.ServiceIdState>(m_native)?.ServiceName ?? new Oca.Occ.DataTypes.OcaString();

        private void ReleaseNative()
        {
            Stubs.Native.Ocp1.Natives.Delete(m_native);
            m_native = null;
        }
    }

    public sealed unsafe partial class OcaMediaStreamParametersAes67
    {
        private global::OcaMediaStreamParametersAes67* m_native;

        private OcaMediaStreamParametersAes67(global::OcaMediaStreamParametersAes67* value)
        {
            m_native = (global::OcaMediaStreamParametersAes67*)Module1.@new((uint)sizeof(global::OcaMediaStreamParametersAes67));
            Module1.ConstructMediaStreamParametersAes67(m_native, value);
        }

        ~OcaMediaStreamParametersAes67() { Dispose(false); }

        private Stubs.Native.Aes67.StreamState State =>
            Stubs.Native.Ocp1.Natives.State<Stubs.Native.Aes67.StreamState>(m_native) ?? new Stubs.Native.Aes67.StreamState();

        public Oca.Occ.DataTypes.OcaString UserName => State.UserName ?? new Oca.Occ.DataTypes.OcaString();
        public Oca.Occ.DataTypes.OcaString SessionName => State.SessionName ?? new Oca.Occ.DataTypes.OcaString();
        public Oca.Occ.DataTypes.OcaString MediaLabel => State.MediaLabel ?? new Oca.Occ.DataTypes.OcaString();
        public Oca.Ocp1.Ocp1NetworkAddress OriginAddress => Address(State.OriginAddress);
        public Oca.Ocp1.Ocp1NetworkAddress DestinationAddress => Address(State.DestinationAddress);

        private static Oca.Ocp1.Ocp1NetworkAddress Address(Stubs.Native.Ocp1.AddressState a)
        {
            return new Oca.Ocp1.Ocp1NetworkAddress(a?.Host ?? new Oca.Occ.DataTypes.OcaString(), (Oca.Occ.DataTypes.OcaUint16)(a?.Port ?? 0));
        }

        private void ReleaseNative()
        {
            Stubs.Native.Ocp1.Natives.Delete(m_native);
            m_native = null;
        }
    }
}

namespace HostInterface
{
    /// <summary>Native AES67 network object of the host interface (none is created until the network is built).</summary>
    internal struct Aes67Network
    {
        public System.IntPtr State;
    }
}

namespace Oca.Aes67.ControlClasses
{
    public partial class OcaMediaTransportNetworkAes67
    {
        private bool m_bDisposed;
        private unsafe global::HostInterface.Aes67Network* m_native;

        private unsafe void ReleaseNative()
        {
            Stubs.Native.Ocp1.Natives.Delete(m_native);
            m_native = null;
        }
    }
}

namespace Oca.Aes67.ConstructionParameters
{
    public partial class OcaMediaTransportNetworkAes67ConstructionParameters
    {
        private void ReleaseNative() { }
    }
}

namespace Oca.Aes67.Proxies.Events
{
    using System.Linq;

    public unsafe partial class OcaMediaTransportNetworkAes67EventHandler
    {
        private bool m_bDisposed;

        private void ReleaseNative() { }

        private void OnSendPacketTimesChanged(ushort sessionID, OcaBlob* context, uint emitterONo, OcaBuffer* packetTimes, OcaPropertyChangeType changeType)
        {
            raise_SendPacketTimesChanged(this, PacketTimes(sessionID, context, emitterONo, packetTimes, changeType));
        }

        private void OnReceivePacketTimesChanged(ushort sessionID, OcaBlob* context, uint emitterONo, OcaBuffer* packetTimes, OcaPropertyChangeType changeType)
        {
            raise_ReceivePacketTimesChanged(this, PacketTimes(sessionID, context, emitterONo, packetTimes, changeType));
        }

        private void OnMinReceiveBufferCapacityChanged(ushort sessionID, OcaBlob* context, uint emitterONo, float value, OcaPropertyChangeType changeType)
        {
            raise_MinReceiveBufferCapacityChanged(this, Interval(sessionID, context, emitterONo, value, changeType));
        }

        private void OnMaxReceiveBufferCapacityChanged(ushort sessionID, OcaBlob* context, uint emitterONo, float value, OcaPropertyChangeType changeType)
        {
            raise_MaxReceiveBufferCapacityChanged(this, Interval(sessionID, context, emitterONo, value, changeType));
        }

        private void OnTransmissionTimeVariationChanged(ushort sessionID, OcaBlob* context, uint emitterONo, float value, OcaPropertyChangeType changeType)
        {
            raise_TransmissionTimeVariationChanged(this, Interval(sessionID, context, emitterONo, value, changeType));
        }

        private static OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs PacketTimes(ushort sessionID, OcaBlob* context, uint emitterONo, OcaBuffer* packetTimes, OcaPropertyChangeType changeType)
        {
            return new OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs(sessionID, Module1.Context(context), emitterONo,
                Module1.PacketTimes(packetTimes).Select(t => (Oca.Occ.DataTypes.Worker.OcaTimeInterval)t).ToList(),
                (Oca.Occ.DataTypes.EventSubscription.OcaPropertyChangeType)(int)changeType);
        }

        private static OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs Interval(ushort sessionID, OcaBlob* context, uint emitterONo, float value, OcaPropertyChangeType changeType)
        {
            return new OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs(sessionID, Module1.Context(context), emitterONo, value,
                (Oca.Occ.DataTypes.EventSubscription.OcaPropertyChangeType)(int)changeType);
        }
    }
}
