// Stand-in for the native half of Oca.Aes67 (042): the C++ AES67 service id and media stream parameter objects
// (unmanaged memory holding a handle to their state) and the event data the network event handler forwards.
using System;
using System.Runtime.InteropServices;
using Stubs.Native.Ocp1;

public struct OcaApplicationNetworkServiceID { public IntPtr State; }

public struct OcaMediaTransportNetworkAes67ServiceID { public IntPtr State; }

public struct OcaMediaStreamParameters { public IntPtr State; }

public struct OcaMediaStreamParametersAes67 { public IntPtr State; }

/// <summary>Native OCA blob passed with an event (the subscription's context).</summary>
public struct OcaBlob { public IntPtr State; }

/// <summary>Native buffer of packet times (seconds).</summary>
public struct OcaBuffer { public IntPtr State; }

/// <summary>Native property change type (values as Oca.Occ.DataTypes.EventSubscription.OcaPropertyChangeType).</summary>
public enum OcaPropertyChangeType
{
    CurrentChanged = 1,
    MinChanged = 2,
    MaxChanged = 3,
    ItemAdded = 4,
    ItemChanged = 5,
    ItemDeleted = 6,
}

namespace Stubs.Native.Aes67
{
    public sealed class ServiceIdState
    {
        public Oca.Occ.DataTypes.OcaString ServiceName;
    }

    public sealed class StreamState
    {
        public ushort SdpVersion;
        public Oca.Occ.DataTypes.OcaString UserName;
        public ulong SessionID;
        public ulong SessionVersion;
        public AddressState OriginAddress;
        public Oca.Occ.DataTypes.OcaString SessionName;
        public AddressState DestinationAddress;
        public byte TimeToLive;
        public Oca.Occ.DataTypes.OcaString MediaLabel;
        public float PacketTime;
        public uint Offset;
        public float LinkOffset;
        public byte PayloadType;

        public StreamState Copy() => (StreamState)MemberwiseClone();

        public bool SameAs(StreamState o) =>
            o != null && SdpVersion == o.SdpVersion && UserName == o.UserName && SessionID == o.SessionID && SessionVersion == o.SessionVersion &&
            Same(OriginAddress, o.OriginAddress) && SessionName == o.SessionName && Same(DestinationAddress, o.DestinationAddress) &&
            TimeToLive == o.TimeToLive && MediaLabel == o.MediaLabel && PacketTime.Equals(o.PacketTime) && Offset == o.Offset &&
            LinkOffset.Equals(o.LinkOffset) && PayloadType == o.PayloadType;

        private static bool Same(AddressState a, AddressState b) => a == null ? b == null : b != null && a.Port == b.Port && a.Host == b.Host;
    }
}

/// <summary>The native functions the Oca.Aes67 wrappers call.</summary>
public static unsafe class Module1
{
    public static void* @new(uint size) => Natives.NewArray(size);

    public static void delete(void* p, uint size) { Natives.DeleteArray(p, size); }

    private static Oca.Occ.DataTypes.OcaString Str(OcaString* s) => Oca.Occ.DataTypes.OcaString.FromNative((IntPtr)s) ?? new Oca.Occ.DataTypes.OcaString();

    private static AddressState Addr(Ocp1NetworkAddress* a) => Natives.State<AddressState>(a);

    private static Stubs.Native.Aes67.StreamState S(void* p) => Natives.State<Stubs.Native.Aes67.StreamState>(p);

    // Service id
    public static OcaMediaTransportNetworkAes67ServiceID* ConstructServiceID(OcaMediaTransportNetworkAes67ServiceID* p, OcaString* serviceName)
        => Natives.Attach(p, new Stubs.Native.Aes67.ServiceIdState { ServiceName = Str(serviceName) });

    public static OcaMediaTransportNetworkAes67ServiceID* ConstructServiceID(OcaMediaTransportNetworkAes67ServiceID* p, OcaMediaTransportNetworkAes67ServiceID* source)
        => Natives.Attach(p, new Stubs.Native.Aes67.ServiceIdState { ServiceName = Natives.State<Stubs.Native.Aes67.ServiceIdState>(source)?.ServiceName });

    public static bool ServiceIDEquals(OcaApplicationNetworkServiceID* a, OcaApplicationNetworkServiceID* b)
    {
        var x = Natives.State<Stubs.Native.Aes67.ServiceIdState>(a);
        var y = Natives.State<Stubs.Native.Aes67.ServiceIdState>(b);
        return x != null && y != null && x.ServiceName == y.ServiceName;
    }

    // Media stream parameters
    public static OcaMediaStreamParametersAes67* ConstructMediaStreamParametersAes67(OcaMediaStreamParametersAes67* p, ushort sdpVersion, OcaString* userName, ulong sessionID,
        ulong sessionVersion, Ocp1NetworkAddress* originAddress, OcaString* sessionName, Ocp1NetworkAddress* destinationAddress, byte timeToLive,
        OcaString* mediaLabel, float packetTime, uint offset, float linkOffset, byte payloadType)
    {
        return Natives.Attach(p, new Stubs.Native.Aes67.StreamState
        {
            SdpVersion = sdpVersion, UserName = Str(userName), SessionID = sessionID, SessionVersion = sessionVersion,
            OriginAddress = Copy(Addr(originAddress)), SessionName = Str(sessionName), DestinationAddress = Copy(Addr(destinationAddress)),
            TimeToLive = timeToLive, MediaLabel = Str(mediaLabel), PacketTime = packetTime, Offset = offset, LinkOffset = linkOffset,
            PayloadType = payloadType,
        });
    }

    public static OcaMediaStreamParametersAes67* ConstructMediaStreamParametersAes67(OcaMediaStreamParametersAes67* p, OcaMediaStreamParametersAes67* source)
        => Natives.Attach(p, (S(source) ?? new Stubs.Native.Aes67.StreamState()).Copy());

    private static AddressState Copy(AddressState a) => a == null ? null : new AddressState { Host = a.Host, Port = a.Port };

    public static ushort GetSdpVersion(OcaMediaStreamParametersAes67* p) => S(p)?.SdpVersion ?? 0;
    public static ulong GetSessionID(OcaMediaStreamParametersAes67* p) => S(p)?.SessionID ?? 0;
    public static ulong GetSessionVersion(OcaMediaStreamParametersAes67* p) => S(p)?.SessionVersion ?? 0;
    public static byte GetTimeToLive(OcaMediaStreamParametersAes67* p) => S(p)?.TimeToLive ?? 0;
    public static float GetPacketTime(OcaMediaStreamParametersAes67* p) => S(p)?.PacketTime ?? 0;
    public static uint GetOffset(OcaMediaStreamParametersAes67* p) => S(p)?.Offset ?? 0;
    public static float GetLinkOffset(OcaMediaStreamParametersAes67* p) => S(p)?.LinkOffset ?? 0;
    public static void SetLinkOffset(OcaMediaStreamParametersAes67* p, float value) { var s = S(p); if (s != null) s.LinkOffset = value; }
    public static byte GetPayloadType(OcaMediaStreamParametersAes67* p) => S(p)?.PayloadType ?? 0;
    public static void SetPayloadType(OcaMediaStreamParametersAes67* p, byte value) { var s = S(p); if (s != null) s.PayloadType = value; }

    public static bool MediaStreamParametersEquals(OcaMediaStreamParameters* a, OcaMediaStreamParameters* b)
    {
        var x = S(a);
        return x != null && x.SameAs(S(b));
    }

    /// <summary>Packet times (seconds) of a native buffer.</summary>
    public static float[] PacketTimes(OcaBuffer* buffer) => buffer == null ? new float[0] : (Natives.State<float[]>(buffer) ?? new float[0]);

    /// <summary>The managed blob a native event context stands for.</summary>
    public static Oca.Occ.DataTypes.OcaBlob Context(OcaBlob* context) => context == null ? new Oca.Occ.DataTypes.OcaBlob() : (Natives.State<Oca.Occ.DataTypes.OcaBlob>(context) ?? new Oca.Occ.DataTypes.OcaBlob());
}
