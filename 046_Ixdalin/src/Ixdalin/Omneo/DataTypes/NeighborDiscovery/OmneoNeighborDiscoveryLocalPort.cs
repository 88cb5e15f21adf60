/*
 * Wraps an 80-byte native local-port record in a serializable managed object. Both constructors
 * allocate the block with Module1.@new and have ConstructLocalPort fill it. If construction
 * throws, they free the block again. After that, the property getters read straight from the block
 * through m_native. Equality is delegated to the native LocalPortsEqual. GetObjectData writes
 * under the same three keys that the serialization constructor reads back.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.Serialization;

namespace Ixdalin.Omneo.DataTypes.NeighborDiscovery
{
    [Serializable]
    public sealed partial class OmneoNeighborDiscoveryLocalPort : ISerializable
    {
        /// <summary>
        /// Rebuilds the object during deserialization from the "PortId", "PortIndex" and
        /// "PortDescription" entries that GetObjectData writes. Renaming a key on only one side
        /// breaks the round trip, because GetValue throws when a key is absent.
        /// </summary>
        protected unsafe OmneoNeighborDiscoveryLocalPort(SerializationInfo info, StreamingContext context)
        {
            OmneoNeighborDiscoveryPortId portId = (OmneoNeighborDiscoveryPortId)info.GetValue("PortId", typeof (OmneoNeighborDiscoveryPortId));
            Oca.Occ.DataTypes.OcaUint8 portIndex = (Oca.Occ.DataTypes.OcaUint8)info.GetValue("PortIndex", typeof (Oca.Occ.DataTypes.OcaUint8));
            Oca.Occ.DataTypes.OcaString portDescription = (Oca.Occ.DataTypes.OcaString)info.GetValue("PortDescription", typeof (Oca.Occ.DataTypes.OcaString));

            // The 80-byte size is also the stride that NativeLocalPortListConverter uses to walk
            // arrays of these records, so the two numbers must stay equal.
            m_native = (global::Natives.OmneoNeighborDiscoveryLocalPort*)global::Module1.@new(80u);
            try
            {
                // ConstructLocalPort runs only when allocation returned a non-null block, and the
                // pointer it returns replaces m_native.
                if (m_native != null)
                    m_native = (global::Natives.OmneoNeighborDiscoveryLocalPort*)global::Module1.ConstructLocalPort(m_native, portId.op_Implicit(), (byte)portIndex, (global::OcaString*)portDescription.op_Implicit());
            }
            catch
            {
                // If construction throws, the raw block goes back to Module1.delete and the field
                // is cleared before rethrowing, so the failed object keeps no pointer to freed
                // memory.
                global::Module1.delete((void*)m_native);
                m_native = null;
                throw;
            }
        }

        public unsafe OmneoNeighborDiscoveryLocalPort(OmneoNeighborDiscoveryPortId portId, Oca.Occ.DataTypes.OcaUint8 portIndex, Oca.Occ.DataTypes.OcaString portDescription)
        {
            // portId and portDescription are turned into native pointers through op_Implicit
            // below, so null is rejected here before any native memory is allocated. portIndex is
            // passed by a cast to byte.
            if ((object)portId == null)
                throw new ArgumentNullException("portId");

            if ((object)portDescription == null)
                throw new ArgumentNullException("portDescription");

            m_native = (global::Natives.OmneoNeighborDiscoveryLocalPort*)global::Module1.@new(80u);
            try
            {
                if (m_native != null)
                    m_native = (global::Natives.OmneoNeighborDiscoveryLocalPort*)global::Module1.ConstructLocalPort(m_native, portId.op_Implicit(), (byte)portIndex, (global::OcaString*)portDescription.op_Implicit());
            }
            catch
            {
                global::Module1.delete((void*)m_native);
                m_native = null;
                throw;
            }
        }

        public unsafe OmneoNeighborDiscoveryPortId PortId
        {
            get
            {
                // Passes the address of the embedded port-id field, not its value, to the explicit
                // conversion into a managed OmneoNeighborDiscoveryPortId.
                var result = (OmneoNeighborDiscoveryPortId)(&m_native->m_localPort);

                // Keeps this wrapper reachable until the native field has been read, so it cannot
                // be collected in the middle of the read.
                GC.KeepAlive(this);
                return result;
            }

        }
        
        public unsafe Oca.Occ.DataTypes.OcaUint8 PortIndex
        {
            get
            {
                var result = (Oca.Occ.DataTypes.OcaUint8)(m_native->m_portIndex);

                GC.KeepAlive(this);
                return result;
            }

        }
        

        public override bool Equals(object obj)
        {
            OmneoNeighborDiscoveryLocalPort tobj = obj as OmneoNeighborDiscoveryLocalPort;
            // The first test goes through the overloaded !=, which gives false when obj is null or
            // not a local port. Only then is the native comparison in == reached.
            return ((OmneoNeighborDiscoveryLocalPort)null != tobj) && (this == tobj);
        }

        public override int GetHashCode()
        {
            // Combines the hashes of PortIndex, PortId and PortDescription by XOR. The trailing ^
            // 0 leaves the value unchanged.
            return PortIndex.GetHashCode() ^
            
            PortId.GetHashCode() ^
            
            PortDescription.GetHashCode() ^
            
            0;
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("PortId", (object)PortId);
            info.AddValue("PortIndex", (object)PortIndex);
            info.AddValue("PortDescription", (object)PortDescription);
        }

        [SpecialName]
        public unsafe global::Natives.OmneoNeighborDiscoveryLocalPort* op_Implicit()
        {
            return m_native;
        }

        public static unsafe explicit operator OmneoNeighborDiscoveryLocalPort(global::Natives.OmneoNeighborDiscoveryLocalPort* value)
        {
            return new OmneoNeighborDiscoveryLocalPort((global::Natives.OmneoNeighborDiscoveryLocalPort*)value);
        }

        /// <summary>
        /// Two nulls compare equal and one null compares unequal. Two instances are compared by
        /// LocalPortsEqual on their native blocks.
        /// </summary>
        public static unsafe bool operator ==(OmneoNeighborDiscoveryLocalPort lhs, OmneoNeighborDiscoveryLocalPort rhs)
        {
            bool result = false;

            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                      result = global::Module1.LocalPortsEqual(lhs.Native, rhs.Native);
            }
            else
            {
                result = (null == (object)rhs);
            }

            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);
            return result;
        }

        public static bool operator !=(OmneoNeighborDiscoveryLocalPort lhs, OmneoNeighborDiscoveryLocalPort rhs)
        {
            return !(lhs == rhs);
        }

        protected unsafe global::Natives.OmneoNeighborDiscoveryLocalPort* Native
        {
            get
            {
                return m_native;
            }
        }

        [HandleProcessCorruptedStateExceptions]
        protected void Dispose(bool disposing)
        {
            // ReleaseNative is called only when disposing is false.
            if (!disposing)
            {
                ReleaseNative();
            }
        }

        private unsafe global::Natives.OmneoNeighborDiscoveryLocalPort* m_native;
    }
}
