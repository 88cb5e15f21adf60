// Stand-in for the outside OCA controller library (Oca.Occ.DataTypes.Network, .BlockMatrix and the block
// proxy): network addresses and interface ids (base classes of the Oca.Ocp1 forms), object identifications.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Runtime.Serialization;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;

namespace Oca.Occ.DataTypes.Network
{
    public enum OcaNetworkControlProtocol
    {
        None = 0,
        OCP1 = 1,
        OCP2 = 2,
        OCP3 = 3,
    }

    /// <summary>Base of the protocol-specific network address forms (OCP.1: host and port).</summary>
    [Serializable]
    public abstract partial class OcaNetworkAddress : ISerializable, IDisposable
    {
        protected OcaNetworkAddress() { }
        protected OcaNetworkAddress(SerializationInfo info, StreamingContext context) { }

        /// <summary>Host name or IP address of the address (set by the protocol form).</summary>
        public virtual string NetworkHost => string.Empty;

        /// <summary>Port of the address (set by the protocol form).</summary>
        public virtual ushort NetworkPort => 0;

        public virtual void GetObjectData(SerializationInfo info, StreamingContext context) { }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }

    [Serializable]
    public abstract partial class OcaNetworkNodeID : ISerializable, IDisposable
    {
        protected OcaNetworkNodeID() { }
        protected OcaNetworkNodeID(SerializationInfo info, StreamingContext context) { }
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context) { }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }

    /// <summary>A network interface of a device or host (the OCP.1 form adds index, address and MAC).</summary>
    [Serializable]
    public partial class OcaNetworkSystemInterfaceID : ISerializable, IDisposable
    {
        protected OcaNetworkSystemInterfaceID() { }
        protected OcaNetworkSystemInterfaceID(SerializationInfo info, StreamingContext context) { }

        /// <summary>An interface as a device reports it.</summary>
        public OcaNetworkSystemInterfaceID(uint interfaceIndex, string ipAddress, byte[] macAddress)
        {
            ReportedInterfaceIndex = interfaceIndex;
            ReportedIpAddress = ipAddress;
            ReportedMacAddress = macAddress;
        }

        public uint ReportedInterfaceIndex { get; protected set; }
        public string ReportedIpAddress { get; protected set; }
        public byte[] ReportedMacAddress { get; protected set; }

        public virtual void GetObjectData(SerializationInfo info, StreamingContext context) { }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }

    [Serializable]
    public abstract partial class OcaNetworkSystemInterfaceDescriptor : ISerializable, IDisposable
    {
        protected OcaNetworkSystemInterfaceDescriptor() { }
        protected OcaNetworkSystemInterfaceDescriptor(SerializationInfo info, StreamingContext context) { }
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context) { }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}

namespace Oca.Occ.DataTypes.BlockMatrix
{
    public partial class OcaClassIdentification
    {
        public OcaClassIdentification(string classID, ushort classVersion) { ClassID = classID; ClassVersion = classVersion; }
        /// <summary>Class id as dotted text (e.g. "1.1.3").</summary>
        public string ClassID { get; }
        public ushort ClassVersion { get; }
    }

    public partial class OcaObjectIdentification
    {
        public OcaObjectIdentification(OcaONo oNo, OcaClassIdentification classIdentification) { ONo = oNo; ClassIdentification = classIdentification; }
        public OcaONo ONo { get; }
        public OcaClassIdentification ClassIdentification { get; }
    }

    public partial class OcaBlockMember
    {
        public OcaBlockMember(OcaObjectIdentification member, OcaONo containerONo) { MemberObjectIdentification = member; ContainerObjectNumber = containerONo; }
        public OcaObjectIdentification MemberObjectIdentification { get; }
        public OcaONo ContainerObjectNumber { get; }
    }
}

namespace Oca.Occ.Proxies.Workers.BlockMatrix
{
    using Oca.Occ.DataTypes.BlockMatrix;

    /// <summary>Proxy of a block of the device: lists its members (the device stand-in has the managers only).</summary>
    public partial class OcaBlockProxy : Oca.Occ.Proxies.OcaRootProxy
    {
        public OcaBlockProxy(OcaSessionID sessionID, OcaONo targetONo) : base(sessionID, targetONo) { }

        /// <summary>Object number of the device stand-in's serial number agent.</summary>
        public static readonly OcaONo SerialNumberAgentONo = new OcaONo(0x10001);

        public OcaStatus GetMembers(out ReadOnlyCollection<OcaObjectIdentification> members)
        {
            var list = new List<OcaObjectIdentification>();
            OcaStatus status = Execute(s =>
            {
                list.Add(new OcaObjectIdentification(new OcaONo(1), new OcaClassIdentification("1.3.1", 2)));
                list.Add(new OcaObjectIdentification(new OcaONo(3), new OcaClassIdentification("1.3.3", 2)));
                list.Add(new OcaObjectIdentification(new OcaONo(4), new OcaClassIdentification("1.3.4", 2)));
                // OMNEO devices hold a serial number agent (class id: setting Omneo.SerialNumberAgentClassID).
                list.Add(new OcaObjectIdentification(SerialNumberAgentONo, new OcaClassIdentification(Stubs.Native.NativeSettings.Get("Omneo.SerialNumberAgentClassID"), 1)));
                return OcaStatus.OK;
            });
            members = list.AsReadOnly();
            return status;
        }

        public OcaStatus GetMembersRecursive(out ReadOnlyCollection<OcaBlockMember> members)
        {
            ReadOnlyCollection<OcaObjectIdentification> direct;
            OcaStatus status = GetMembers(out direct);
            var list = new List<OcaBlockMember>();
            if (direct != null) foreach (var m in direct) list.Add(new OcaBlockMember(m, TargetONo));
            members = list.AsReadOnly();
            return status;
        }
    }
}

namespace Oca.Occ.DataTypes.Network
{
    public enum OcaNetworkLinkType
    {
        None = 0,
        EthernetWired = 1,
        EthernetWireless = 2,
        USB = 3,
        SerialP2P = 4,
    }
}

namespace Oca.Occ.DataTypes.Addressing
{
    /// <summary>Direction of an OCA port; the one type of this namespace, which Ocp1Network imports.</summary>
    public enum OcaPortMode
    {
        Input = 1,
        Output = 2,
    }
}

namespace Oca.Occ.Proxies.Agents.Events
{
    /// <summary>Forwards a network's notifications to application code.</summary>
    public partial class OcaNetworkEventHandler : IDisposable
    {
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}
