// Stand-in for the outside OCA controller library (Oca.Occ media transport networks: construction parameters,
// service ids, media stream parameters, time intervals and the network event handler), the bases of Oca.Aes67.
using System;
using System.Globalization;
using System.Runtime.Serialization;

namespace Oca.Occ.ConstructionParameters
{
    /// <summary>Base of the parameters an OCA object is constructed with.</summary>
    [Serializable]
    public abstract partial class OcaConstructionParameters : ISerializable, IDisposable
    {
        protected OcaConstructionParameters() { }
        protected OcaConstructionParameters(SerializationInfo info, StreamingContext context) { }
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context) { }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}

namespace Oca.Occ.ConstructionParameters.Networks
{
    [Serializable]
    public abstract partial class OcaMediaTransportNetworkConstructionParameters : Oca.Occ.ConstructionParameters.OcaConstructionParameters
    {
        protected OcaMediaTransportNetworkConstructionParameters() { }
        protected OcaMediaTransportNetworkConstructionParameters(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}

namespace Oca.Occ.ControlClasses.Networks
{
    /// <summary>Base of the media transport networks of the local device.</summary>
    public abstract partial class OcaMediaTransportNetwork : Oca.Occ.ControlClasses.Agents.OcaNetwork
    {
        protected OcaMediaTransportNetwork() { }
    }
}

namespace Oca.Occ.DataTypes.Network
{
    /// <summary>Base of the service ids of application networks (e.g. an AES67 service name).</summary>
    [Serializable]
    public abstract partial class OcaApplicationNetworkServiceID : ISerializable, IDisposable
    {
        protected OcaApplicationNetworkServiceID() { }
        protected OcaApplicationNetworkServiceID(SerializationInfo info, StreamingContext context) { }
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context) { }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}

namespace Oca.Occ.DataTypes.Network.MediaStream
{
    /// <summary>Base of the protocol-specific media stream parameters.</summary>
    [Serializable]
    public abstract partial class OcaMediaStreamParameters : ISerializable, IDisposable
    {
        protected OcaMediaStreamParameters() { }
        protected OcaMediaStreamParameters(SerializationInfo info, StreamingContext context) { }
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context) { }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}

namespace Oca.Occ.DataTypes.Worker
{
    /// <summary>Time interval in seconds.</summary>
    [Serializable]
    public partial struct OcaTimeInterval : IEquatable<OcaTimeInterval>
    {
        public OcaTimeInterval(float seconds) { Value = seconds; }
        public float Value { get; }
        public static implicit operator OcaTimeInterval(float seconds) => new OcaTimeInterval(seconds);
        public static explicit operator float(OcaTimeInterval value) => value.Value;
        public bool Equals(OcaTimeInterval other) => Value.Equals(other.Value);
        public override bool Equals(object obj) => obj is OcaTimeInterval o && Equals(o);
        public override int GetHashCode() => Value.GetHashCode();
        public override string ToString() => Value.ToString(CultureInfo.InvariantCulture);
    }
}

namespace Oca.Occ.Proxies.Networks.Events
{
    /// <summary>Forwards a media transport network's notifications to application code.</summary>
    public partial class OcaMediaTransportNetworkEventHandler : IDisposable
    {
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}
