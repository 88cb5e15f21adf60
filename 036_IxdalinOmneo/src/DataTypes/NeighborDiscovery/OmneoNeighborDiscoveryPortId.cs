/*
 * Wraps a native neighbor-discovery port identifier, made of a subtype and an OcaString, in a
 * serializable managed class backed by a 64-byte native block. Both constructors allocate the
 * block with Module1.@new, fill it through Module1.jgs, and free it with Module1.delete if that
 * call throws. Null checks use ReferenceEquals, so they never go through the overloaded ==
 * operator. Equality is decided by Module1.oel on the two native blocks.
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
    public sealed partial class OmneoNeighborDiscoveryPortId : ISerializable {

        #region Constructors

        protected unsafe OmneoNeighborDiscoveryPortId(SerializationInfo info, StreamingContext context) {

            m_native = null;

            OmneoNeighborDiscoveryPortIdSubType type = (OmneoNeighborDiscoveryPortIdSubType)info.GetValue("Type", typeof(OmneoNeighborDiscoveryPortIdSubType));
            Oca.Occ.DataTypes.OcaString portId = (Oca.Occ.DataTypes.OcaString)info.GetValue("PortId", typeof(Oca.Occ.DataTypes.OcaString));

            global::OmneoNeighborDiscoveryPortId* tmp = (global::OmneoNeighborDiscoveryPortId*)Module1.@new(64ul);

            try {

                // The subtype crosses by underlying value, so the managed and native enums must
                // number alike. The string contributes its native pointer.
                m_native = (tmp != null) ? Module1.jgs(tmp, (global::OmneoNeighborDiscoveryPortIdSubType)type, portId.op_Implicit()) : null;
            }
            catch {

                // Frees the 64-byte block only when Module1.jgs throws, then rethrows.
                Module1.delete(tmp, 64ul);
                throw;
            }
        }

        public unsafe OmneoNeighborDiscoveryPortId(OmneoNeighborDiscoveryPortIdSubType portIdSubType, Oca.Occ.DataTypes.OcaString portId) {

            m_native = null;

            // A null portId is rejected before allocation.
            if (null == portId) {

                throw new ArgumentNullException("portId");
            }

            global::OmneoNeighborDiscoveryPortId* tmp = (global::OmneoNeighborDiscoveryPortId*)Module1.@new(64ul);

            try {

                m_native = (tmp != null) ? Module1.jgs(tmp, (global::OmneoNeighborDiscoveryPortIdSubType)portIdSubType, portId.op_Implicit()) : null;
            }
            catch {

                Module1.delete(tmp, 64ul);
                throw;
            }

            // Keeps portId reachable until Module1.jgs has used its native pointer.
            GC.KeepAlive(portId);
        }
        #endregion

        #region Methods

        [return: MarshalAs(UnmanagedType.U1)]
        public override sealed bool Equals(object obj) {

            bool result;

            OmneoNeighborDiscoveryPortId rhs = obj as OmneoNeighborDiscoveryPortId;

            // A null obj, or one of another type, gives false without calling ==.
            result = !ReferenceEquals(null, rhs);

            if (result) {

                result = (this == rhs);
            }

            return result;
        }

        [SecurityCritical()]
        public void GetObjectData(SerializationInfo info, StreamingContext context) {

            if (null != info) {

                // Keys must match the ones read by the serialization constructor.
                info.AddValue("Type", (object) PortIdSubType);
                info.AddValue("PortId", (object) PortId);
            }
        }

        [SpecialName()]
        public unsafe global::OmneoNeighborDiscoveryPortId* op_Implicit() {

            return m_native;
        }

        public static unsafe explicit operator OmneoNeighborDiscoveryPortId(global::OmneoNeighborDiscoveryPortId* value) {

            return new OmneoNeighborDiscoveryPortId(value);
        }
        #endregion

        #region Operators

        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool operator ==(OmneoNeighborDiscoveryPortId lhs, OmneoNeighborDiscoveryPortId rhs) {

            bool result = false;

            // Both null is equal and one null is unequal. Only two live wrappers reach
            // Module1.oel.
            if (!ReferenceEquals(null, lhs)) {

                if (!ReferenceEquals(null, rhs)) {

                    result = Module1.oel(lhs.Native, rhs.Native);
                }
            }
            else {

                result = ReferenceEquals(null, rhs);
            }

            // Keeps both wrappers reachable until Module1.oel has returned.
            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);

            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(OmneoNeighborDiscoveryPortId lhs, OmneoNeighborDiscoveryPortId rhs) {

            return !(lhs == rhs);
        }
        #endregion

        #region Private members

        protected unsafe global::OmneoNeighborDiscoveryPortId* Native => m_native;

        [SecurityCritical()]
        private unsafe global::OmneoNeighborDiscoveryPortId* m_native;

        #endregion
    }
}

#endregion
