/*
 * Wraps a 240-byte native record describing a neighbor seen on a port. The record holds how long
 * the neighbor has been known, the protocol, the local and remote port ids, the remote chassis id
 * and three remote system strings. Both constructors allocate the block with Module1.@new and fill
 * it through ConstructRemotePort, freeing it if that throws. Getters read the native fields in
 * place, and equality is decided by RemotePortsEqual. GetObjectData writes the eight values under
 * the keys the serialization constructor reads.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.Serialization;

namespace Ixdalin.Omneo.DataTypes.NeighborDiscovery
{
    [Serializable]
    public sealed partial class OmneoNeighborDiscoveryRemotePort : ISerializable
    {
        protected unsafe OmneoNeighborDiscoveryRemotePort(SerializationInfo info, StreamingContext context)
        {
            Oca.Occ.DataTypes.OcaUint64 secondsKnown = (Oca.Occ.DataTypes.OcaUint64)info.GetValue("SecondsKnown", typeof (Oca.Occ.DataTypes.OcaUint64));
            OmneoNeighborDiscoveryProtocolType protocolType = (OmneoNeighborDiscoveryProtocolType)info.GetValue("ProtocolType", typeof (OmneoNeighborDiscoveryProtocolType));
            // The keys use the "ID" spelling (LocalPortID, RemoteChassisID, RemotePortID) rather
            // than the property names, and must match the ones in GetObjectData exactly.
            OmneoNeighborDiscoveryPortId localPortId = (OmneoNeighborDiscoveryPortId)info.GetValue("LocalPortID", typeof (OmneoNeighborDiscoveryPortId));
            OmneoNeighborDiscoveryChassisId remoteChassisId = (OmneoNeighborDiscoveryChassisId)info.GetValue("RemoteChassisID", typeof (OmneoNeighborDiscoveryChassisId));
            OmneoNeighborDiscoveryPortId remotePortId = (OmneoNeighborDiscoveryPortId)info.GetValue("RemotePortID", typeof (OmneoNeighborDiscoveryPortId));
            Oca.Occ.DataTypes.OcaString remoteSystemName = (Oca.Occ.DataTypes.OcaString)info.GetValue("RemoteSystemName", typeof (Oca.Occ.DataTypes.OcaString));
            Oca.Occ.DataTypes.OcaString remoteSystemDescription = (Oca.Occ.DataTypes.OcaString)info.GetValue("RemoteSystemDescription", typeof (Oca.Occ.DataTypes.OcaString));
            Oca.Occ.DataTypes.OcaString remoteSystemManagementIP = (Oca.Occ.DataTypes.OcaString)info.GetValue("RemoteSystemManagementIP", typeof (Oca.Occ.DataTypes.OcaString));

            // The 240-byte size matches the stride that NativeRemotePortListConverter uses when
            // stepping through native arrays of these records.
            m_native = (global::Natives.OmneoNeighborDiscoveryRemotePort*)global::Module1.@new(240u);
            try
            {
                // The managed enum is cast to the native protocol type, and each id and string
                // wrapper is passed as its native pointer. Construction runs only if allocation
                // returned a non-null block.
                if (m_native != null)
                    m_native = (global::Natives.OmneoNeighborDiscoveryRemotePort*)global::Module1.ConstructRemotePort(m_native, (ulong)secondsKnown, (global::Natives.OmneoNeighborDiscoveryProtocolType)protocolType, localPortId.op_Implicit(), remoteChassisId.op_Implicit(), remotePortId.op_Implicit(), (global::OcaString*)remoteSystemName.op_Implicit(), (global::OcaString*)remoteSystemDescription.op_Implicit(), (global::OcaString*)remoteSystemManagementIP.op_Implicit());
            }
            catch
            {
                // On failure the raw block is freed and m_native cleared before the exception
                // propagates.
                global::Module1.delete((void*)m_native);
                m_native = null;
                throw;
            }
        }

        public unsafe OmneoNeighborDiscoveryRemotePort(Oca.Occ.DataTypes.OcaUint64 secondsKnown, OmneoNeighborDiscoveryProtocolType protocolType, OmneoNeighborDiscoveryPortId localPortId, OmneoNeighborDiscoveryChassisId remoteChassisId, OmneoNeighborDiscoveryPortId remotePortId, Oca.Occ.DataTypes.OcaString remoteSystemName, Oca.Occ.DataTypes.OcaString remoteSystemDescription, Oca.Occ.DataTypes.OcaString remoteSystemManagementIP)
        {
            // The six reference arguments are checked before allocation, because each is turned
            // into a native pointer via op_Implicit. secondsKnown and protocolType are converted
            // by cast.
            if ((object)localPortId == null)
                throw new ArgumentNullException("localPortId");

            if ((object)remoteChassisId == null)
                throw new ArgumentNullException("remoteChassisId");

            if ((object)remotePortId == null)
                throw new ArgumentNullException("remotePortId");

            if ((object)remoteSystemName == null)
                throw new ArgumentNullException("remoteSystemName");

            if ((object)remoteSystemDescription == null)
                throw new ArgumentNullException("remoteSystemDescription");

            if ((object)remoteSystemManagementIP == null)
                throw new ArgumentNullException("remoteSystemManagementIP");

            m_native = (global::Natives.OmneoNeighborDiscoveryRemotePort*)global::Module1.@new(240u);
            try
            {
                if (m_native != null)
                    m_native = (global::Natives.OmneoNeighborDiscoveryRemotePort*)global::Module1.ConstructRemotePort(m_native, (ulong)secondsKnown, (global::Natives.OmneoNeighborDiscoveryProtocolType)protocolType, localPortId.op_Implicit(), remoteChassisId.op_Implicit(), remotePortId.op_Implicit(), (global::OcaString*)remoteSystemName.op_Implicit(), (global::OcaString*)remoteSystemDescription.op_Implicit(), (global::OcaString*)remoteSystemManagementIP.op_Implicit());
            }
            catch
            {
                global::Module1.delete((void*)m_native);
                m_native = null;
                throw;
            }
        }

        public unsafe Oca.Occ.DataTypes.OcaUint64 SecondsKnown
        {
            get
            {
                // Reads the 64-bit seconds value directly from the native block.
                var result = (Oca.Occ.DataTypes.OcaUint64)(m_native->m_secondsKnown);

                GC.KeepAlive(this);
                return result;
            }

        }
        
        public unsafe OmneoNeighborDiscoveryProtocolType ProtocolType
        {
            get
            {
                // Casts the native protocol-type field to the managed enum, the reverse of the
                // cast made in the constructors.
                var result = (OmneoNeighborDiscoveryProtocolType)(m_native->m_protocolType);

                GC.KeepAlive(this);
                return result;
            }

        }
        
        public unsafe OmneoNeighborDiscoveryPortId LocalPortId
        {
            get
            {
                // The three id getters pass the address of the embedded field, not its value, to
                // the explicit conversion.
                var result = (OmneoNeighborDiscoveryPortId)(&m_native->m_localPortID);

                // Keeps the wrapper reachable until the read is done, so its native block stays in
                // use during the read.
                GC.KeepAlive(this);
                return result;
            }

        }
        
        public unsafe OmneoNeighborDiscoveryChassisId RemoteChassisId
        {
            get
            {
                var result = (OmneoNeighborDiscoveryChassisId)(&m_native->m_remoteChassisID);

                GC.KeepAlive(this);
                return result;
            }

        }
        
        public unsafe OmneoNeighborDiscoveryPortId RemotePortId
        {
            get
            {
                var result = (OmneoNeighborDiscoveryPortId)(&m_native->m_remotePortID);

                GC.KeepAlive(this);
                return result;
            }

        }
        

        public override bool Equals(object obj)
        {
            OmneoNeighborDiscoveryRemotePort tobj = obj as OmneoNeighborDiscoveryRemotePort;
            // Returns false for null or another type via the overloaded !=, before the native
            // comparison runs.
            return ((OmneoNeighborDiscoveryRemotePort)null != tobj) && (this == tobj);
        }

        public override unsafe int GetHashCode()
        {
            // XORs the eight field hashes. The protocol type is read from m_native directly, with
            // the same cast as the ProtocolType property. The final ^ 0 does not change the
            // result.
            return SecondsKnown.GetHashCode() ^
            ((OmneoNeighborDiscoveryProtocolType)(m_native->m_protocolType)).GetHashCode() ^
            LocalPortId.GetHashCode() ^
            RemoteChassisId.GetHashCode() ^
            RemotePortId.GetHashCode() ^
            RemoteSystemName.GetHashCode() ^
            RemoteSystemDescription.GetHashCode() ^
            RemoteSystemManagementIP.GetHashCode() ^
            0;
        }

        public unsafe void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("SecondsKnown", (object)SecondsKnown);
            // Stores the protocol type as the managed enum, which is what the serialization
            // constructor casts back when it reads "ProtocolType".
            info.AddValue("ProtocolType", (object)(OmneoNeighborDiscoveryProtocolType)(m_native->m_protocolType));
            info.AddValue("LocalPortID", (object)LocalPortId);
            info.AddValue("RemoteChassisID", (object)RemoteChassisId);
            info.AddValue("RemotePortID", (object)RemotePortId);
            info.AddValue("RemoteSystemName", (object)RemoteSystemName);
            info.AddValue("RemoteSystemDescription", (object)RemoteSystemDescription);
            info.AddValue("RemoteSystemManagementIP", (object)RemoteSystemManagementIP);
        }

        [SpecialName]
        public unsafe global::Natives.OmneoNeighborDiscoveryRemotePort* op_Implicit()
        {
            return m_native;
        }

        public static unsafe explicit operator OmneoNeighborDiscoveryRemotePort(global::Natives.OmneoNeighborDiscoveryRemotePort* value)
        {
            return new OmneoNeighborDiscoveryRemotePort((global::Natives.OmneoNeighborDiscoveryRemotePort*)value);
        }

        public static unsafe bool operator ==(OmneoNeighborDiscoveryRemotePort lhs, OmneoNeighborDiscoveryRemotePort rhs)
        {
            bool result = false;

            // Both null compares equal and one null compares unequal. Otherwise RemotePortsEqual
            // compares the two native blocks.
            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                      result = global::Module1.RemotePortsEqual(lhs.Native, rhs.Native);
            }
            else
            {
                result = (null == (object)rhs);
            }

            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);
            return result;
        }

        public static bool operator !=(OmneoNeighborDiscoveryRemotePort lhs, OmneoNeighborDiscoveryRemotePort rhs)
        {
            return !(lhs == rhs);
        }

        protected unsafe global::Natives.OmneoNeighborDiscoveryRemotePort* Native
        {
            get
            {
                // Used by == to reach the native record of each operand.
                return m_native;
            }
        }

        [HandleProcessCorruptedStateExceptions]
        protected void Dispose(bool disposing)
        {
            // ReleaseNative runs only when disposing is false.
            if (!disposing)
            {
                ReleaseNative();
            }
        }

        /// <summary>
        /// Native record pointer. It is null after a failed allocation or construction.
        /// </summary>
        private unsafe global::Natives.OmneoNeighborDiscoveryRemotePort* m_native;
    }
}
