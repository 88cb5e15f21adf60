/*
 * Wraps a native neighbor-discovery local port in a serializable managed class backed by a
 * 128-byte native block. The port is made of a port identifier, an 8-bit index and a description
 * string. Every constructor takes the block from Module1.@new, fills it through Module1.jgy, and
 * releases it with Module1.delete if that call throws. Nested values cross to native code as
 * pointers obtained from their op_Implicit methods. Equality goes through Module1.oek, and
 * GetHashCode combines the hashes of the three properties.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Security;
using System.Runtime.Serialization;

#region Visual C++ Type Mapping

namespace Ixdalin.Omneo.DataTypes.NeighborDiscovery {

    [Serializable()]
    public sealed partial class OmneoNeighborDiscoveryLocalPort : ISerializable {

        #region Constructors

        protected unsafe OmneoNeighborDiscoveryLocalPort(SerializationInfo info, StreamingContext context) {

            m_native = null;

            // PortId and PortDescription come back as managed wrappers, and their native pointers
            // are taken below.
            OmneoNeighborDiscoveryPortId portId = (OmneoNeighborDiscoveryPortId)info.GetValue("PortId", typeof(OmneoNeighborDiscoveryPortId));
            Oca.Occ.DataTypes.OcaUint8 portIndex = (Oca.Occ.DataTypes.OcaUint8)info.GetValue("PortIndex", typeof(Oca.Occ.DataTypes.OcaUint8));
            Oca.Occ.DataTypes.OcaString portDescription = (Oca.Occ.DataTypes.OcaString)info.GetValue("PortDescription", typeof(Oca.Occ.DataTypes.OcaString));

            global::OmneoNeighborDiscoveryLocalPort* tmp = (global::OmneoNeighborDiscoveryLocalPort*)Module1.@new(128ul);

            try {

                // (byte)portIndex turns the OcaUint8 into the raw byte the native call takes.
                // portId and portDescription contribute their native pointers.
                m_native = (tmp != null) ? Module1.jgy(tmp, portId.op_Implicit(), (byte)portIndex, portDescription.op_Implicit()) : null;
            }
            catch {

                // The 128-byte size must match the allocation above.
                Module1.delete(tmp, 128ul);
                throw;
            }
        }

        public unsafe OmneoNeighborDiscoveryLocalPort(OmneoNeighborDiscoveryLocalPort source) {

            m_native = null;

            if (null == source) {

                throw new ArgumentNullException("source");
            }

            global::OmneoNeighborDiscoveryLocalPort* tmp = (global::OmneoNeighborDiscoveryLocalPort*)Module1.@new(128ul);

            try {

                // Copies from source's native block, giving the new wrapper its own allocation.
                m_native = (tmp != null) ? Module1.jgy(tmp, source.m_native) : null;
            }
            catch {

                Module1.delete(tmp, 128ul);
                throw;
            }

            // Keeps source reachable until the copy has read its native block.
            GC.KeepAlive(source);
        }

        public unsafe OmneoNeighborDiscoveryLocalPort(OmneoNeighborDiscoveryPortId portId, Oca.Occ.DataTypes.OcaUint8 portIndex, Oca.Occ.DataTypes.OcaString portDescription) {

            m_native = null;

            // Both reference arguments are checked before allocating; portIndex is not checked.
            if (null == portId) {

                throw new ArgumentNullException("portId");
            }

            if (null == portDescription) {

                throw new ArgumentNullException("portDescription");
            }

            global::OmneoNeighborDiscoveryLocalPort* tmp = (global::OmneoNeighborDiscoveryLocalPort*)Module1.@new(128ul);

            try {

                m_native = (tmp != null) ? Module1.jgy(tmp, portId.op_Implicit(), (byte)portIndex, portDescription.op_Implicit()) : null;
            }
            catch {

                // Frees the block only when Module1.jgy throws, then rethrows.
                Module1.delete(tmp, 128ul);
                throw;
            }
        }
        #endregion

        #region Methods

        [return: MarshalAs(UnmanagedType.U1)]
        public override sealed bool Equals(object obj) {

            bool result;

            OmneoNeighborDiscoveryLocalPort rhs = obj as OmneoNeighborDiscoveryLocalPort;

            result = (null != rhs);

            if (result) {

                result = (this == (OmneoNeighborDiscoveryLocalPort) rhs);
            }

            return result;
        }

        public override sealed int GetHashCode() {

            Oca.Occ.DataTypes.OcaUint8 portIndex = PortIndex;

            // Combines the three property hashes with XOR, so the result changes whenever any
            // single component's hash changes on its own.
            return portIndex.GetHashCode() ^ PortId.GetHashCode() ^ PortDescription.GetHashCode();
        }

        [SecurityCritical()]
        public void GetObjectData(SerializationInfo info, StreamingContext context) {

            if (null != info) {

                info.AddValue("PortId", (object) PortId);

                Oca.Occ.DataTypes.OcaUint8 portIndex = PortIndex;

                // Keys must match the ones read by the serialization constructor.
                info.AddValue("PortIndex", (object) portIndex);
                info.AddValue("PortDescription", (object) PortDescription);
            }
        }

        [SpecialName()]
        public unsafe global::OmneoNeighborDiscoveryLocalPort* op_Implicit() {

            return m_native;
        }

        public static unsafe explicit operator OmneoNeighborDiscoveryLocalPort(global::OmneoNeighborDiscoveryLocalPort* value) {

            return new OmneoNeighborDiscoveryLocalPort(value);
        }
        #endregion

        #region Operators

        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool operator ==(OmneoNeighborDiscoveryLocalPort lhs, OmneoNeighborDiscoveryLocalPort rhs) {

            bool result = false;

            if (null != (object) lhs) {

                if (null != (object) rhs) {

                    // Reached only when both sides are non-null. One null gives false and two
                    // nulls give true.
                    result = Module1.oek(lhs.Native, rhs.Native);
                }
            }
            else {

                result = (null == (object) rhs);
            }

            // Keeps both wrappers reachable until Module1.oek has returned.
            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);

            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(OmneoNeighborDiscoveryLocalPort lhs, OmneoNeighborDiscoveryLocalPort rhs) {

            return !(lhs == rhs);
        }
        #endregion

        #region Private members

        protected unsafe global::OmneoNeighborDiscoveryLocalPort* Native => m_native;

        [SecurityCritical()]
        private unsafe global::OmneoNeighborDiscoveryLocalPort* m_native;

        #endregion
    }
}

#endregion
