/*
 * Wraps a native neighbor-discovery chassis identifier, made of a subtype plus an OcaString, in a
 * serializable managed class backed by a 64-byte native block. Both constructors allocate the
 * block with Module1.@new and fill it through Module1.jhd with the subtype and the string's native
 * pointer. If that call throws, they free the block with Module1.delete. Equality runs through
 * Module1.oej on the two native blocks, and serialization stores the values under the keys "Type"
 * and "ChassisId".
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
    public sealed partial class OmneoNeighborDiscoveryChassisId : ISerializable {

        #region Constructors

        protected unsafe OmneoNeighborDiscoveryChassisId(SerializationInfo info, StreamingContext context) {

            m_native = null;

            OmneoNeighborDiscoveryChassisIdSubType type = (OmneoNeighborDiscoveryChassisIdSubType)info.GetValue("Type", typeof(OmneoNeighborDiscoveryChassisIdSubType));
            Oca.Occ.DataTypes.OcaString chassisId = (Oca.Occ.DataTypes.OcaString)info.GetValue("ChassisId", typeof(Oca.Occ.DataTypes.OcaString));

            global::OmneoNeighborDiscoveryChassisId* tmp = (global::OmneoNeighborDiscoveryChassisId*)Module1.@new(64ul);

            try {

                // chassisId.op_Implicit() hands over the string's native pointer. A null chassisId
                // read from the serialization data would throw here, inside the try, so the block
                // is freed before the exception leaves.
                m_native = (tmp != null) ? Module1.jhd(tmp, (global::OmneoNeighborDiscoveryChassisIdSubType)type, chassisId.op_Implicit()) : null;
            }
            catch {

                // The 64-byte size must match the one given to Module1.@new above.
                Module1.delete(tmp, 64ul);
                throw;
            }
        }

        public unsafe OmneoNeighborDiscoveryChassisId(OmneoNeighborDiscoveryChassisIdSubType type, Oca.Occ.DataTypes.OcaString chassisId) {

            m_native = null;

            // A null string is rejected before any native memory is taken.
            if (null == chassisId) {

                throw new ArgumentNullException("chassisId");
            }

            global::OmneoNeighborDiscoveryChassisId* tmp = (global::OmneoNeighborDiscoveryChassisId*)Module1.@new(64ul);

            try {

                m_native = (tmp != null) ? Module1.jhd(tmp, (global::OmneoNeighborDiscoveryChassisIdSubType)type, chassisId.op_Implicit()) : null;
            }
            catch {

                Module1.delete(tmp, 64ul);
                throw;
            }

            // Keeps chassisId reachable until Module1.jhd has used its native pointer.
            GC.KeepAlive(chassisId);
        }
        #endregion

        #region Methods

        [return: MarshalAs(UnmanagedType.U1)]
        public override sealed bool Equals(object obj) {

            bool result;

            OmneoNeighborDiscoveryChassisId rhs = obj as OmneoNeighborDiscoveryChassisId;

            result = (null != rhs);

            if (result) {

                // Reached only for a non-null OmneoNeighborDiscoveryChassisId, so the result comes
                // from Module1.oej.
                result = (this == (OmneoNeighborDiscoveryChassisId) rhs);
            }

            return result;
        }

        [SecurityCritical()]
        public void GetObjectData(SerializationInfo info, StreamingContext context) {

            if (null != info) {

                // These key names must stay in step with the ones the serialization constructor
                // reads.
                info.AddValue("Type", (object) ChassisIdSubType);
                info.AddValue("ChassisId", (object) ChassisId);
            }
        }

        [SpecialName()]
        public unsafe global::OmneoNeighborDiscoveryChassisId* op_Implicit() {

            return m_native;
        }

        public static unsafe explicit operator OmneoNeighborDiscoveryChassisId(global::OmneoNeighborDiscoveryChassisId* value) {

            return new OmneoNeighborDiscoveryChassisId(value);
        }
        #endregion

        #region Operators

        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool operator ==(OmneoNeighborDiscoveryChassisId lhs, OmneoNeighborDiscoveryChassisId rhs) {

            bool result = false;

            // Both null is equal and one null is unequal. Only two live instances reach
            // Module1.oej.
            if (null != (object) lhs) {

                if (null != (object) rhs) {

                    result = Module1.oej(lhs.Native, rhs.Native);
                }
            }
            else {

                result = (null == (object) rhs);
            }

            // Keeps both wrappers reachable until Module1.oej has returned.
            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);

            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(OmneoNeighborDiscoveryChassisId lhs, OmneoNeighborDiscoveryChassisId rhs) {

            return !(lhs == rhs);
        }
        #endregion

        #region Private members

        protected unsafe global::OmneoNeighborDiscoveryChassisId* Native => m_native;

        [SecurityCritical()]
        private unsafe global::OmneoNeighborDiscoveryChassisId* m_native;

        #endregion
    }
}

#endregion
