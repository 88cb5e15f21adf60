/*
 * Wraps a native RSTP port-state record in a serializable managed class. The record is held as a
 * 32-byte native block behind m_native. Constructors allocate the block with Module1.@new, fill it
 * through Module1.oam, and free it with Module1.delete if that call throws. Equals defers to ==,
 * which compares the native blocks through Module1.oap. GetObjectData writes six named values from
 * the class's properties, and the serialization constructor reads the same names back to rebuild
 * the block.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Security;
using System.Runtime.Serialization;

#region Visual C++ Type Mapping

namespace Ixdalin.Omneo.DataTypes.Diagnostics {

    [Serializable()]
    public sealed partial class OmneoRstpPortStateInformation : ISerializable {

        #region Constructors

        /// <summary>
        /// The keys read here must match the ones GetObjectData writes, including the spelling
        /// "Linkup". A missing key makes GetValue throw before anything is allocated.
        /// </summary>
        protected unsafe OmneoRstpPortStateInformation(SerializationInfo info, StreamingContext context) {

            m_native = null;

            Oca.Occ.DataTypes.OcaUint32 secsSinceLastChange = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("SecsSinceLastChange", typeof(Oca.Occ.DataTypes.OcaUint32));
            OmneoRstpPortRole portRole = (OmneoRstpPortRole)info.GetValue("PortRole", typeof(OmneoRstpPortRole));
            Oca.Occ.DataTypes.OcaUint32 portPathCost = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("PortPathCost", typeof(Oca.Occ.DataTypes.OcaUint32));
            OmneoRstpPortState portState = (OmneoRstpPortState)info.GetValue("PortState", typeof(OmneoRstpPortState));
            Oca.Occ.DataTypes.OcaUint32 priority = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("Priority", typeof(Oca.Occ.DataTypes.OcaUint32));
            Oca.Occ.DataTypes.OcaBoolean linkUp = (Oca.Occ.DataTypes.OcaBoolean)info.GetValue("Linkup", typeof(Oca.Occ.DataTypes.OcaBoolean));

            global::OmneoRstpPortStateInformation* tmp = (global::OmneoRstpPortStateInformation*)Module1.@new(32ul);

            try {

                // A null result from Module1.@new leaves m_native null. The enum casts convert by
                // underlying value, so the managed and native enums must keep the same numbers.
                m_native = (tmp != null) ? Module1.oam(tmp, (bool)linkUp, (uint)priority, (global::OmneoRstpPortState)portState, (uint)portPathCost, (global::OmneoRstpPortRole)portRole, (uint)secsSinceLastChange) : null;
            }
            catch {

                // Runs only when Module1.oam throws. It frees the block with the same 32-byte size
                // given to Module1.@new, then rethrows, so the allocation does not leak.
                Module1.delete(tmp, 32ul);
                throw;
            }
        }

        public unsafe OmneoRstpPortStateInformation(OmneoRstpPortStateInformation source) {

            m_native = null;

            if (null == source) {

                throw new ArgumentNullException("source");
            }

            global::OmneoRstpPortStateInformation* tmp = (global::OmneoRstpPortStateInformation*)Module1.@new(32ul);

            try {

                // The copy gets its own native block, filled from source's block by the
                // two-argument Module1.oam.
                m_native = (tmp != null) ? Module1.oam(tmp, source.m_native) : null;
            }
            catch {

                Module1.delete(tmp, 32ul);
                throw;
            }

            // Keeps source reachable until Module1.oam has finished reading its native block.
            GC.KeepAlive(source);
        }

        #endregion

        #region Methods

        [return: MarshalAs(UnmanagedType.U1)]
        public override sealed bool Equals(object obj) {

            bool result;

            // A null obj, or an object of another type, gives false without reaching ==.
            OmneoRstpPortStateInformation rhs = obj as OmneoRstpPortStateInformation;

            result = (null != rhs);

            if (result) {

                result = (this == rhs);
            }

            return result;
        }

        [SecurityCritical()]
        public void GetObjectData(SerializationInfo info, StreamingContext context) {

            if (null != info) {

                info.AddValue("Linkup", (object) LinkUp);
                info.AddValue("Priority", (object) Priority);
                info.AddValue("PortState", (object) State);
                info.AddValue("PortPathCost", (object) PortPathCost);
                info.AddValue("PortRole", (object) Role);
                info.AddValue("SecsSinceLastChange", (object) SecsSinceLastChange);
            }
        }

        [SpecialName()]
        public unsafe global::OmneoRstpPortStateInformation* op_Implicit() {

            return m_native;
        }

        public static unsafe explicit operator OmneoRstpPortStateInformation(global::OmneoRstpPortStateInformation* value) {

            return new OmneoRstpPortStateInformation(value);
        }
        #endregion

        #region Operators

        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool operator ==(OmneoRstpPortStateInformation lhs, OmneoRstpPortStateInformation rhs) {

            bool result = false;

            // Two nulls compare equal and a single null compares unequal. Only two live wrappers
            // reach Module1.oap.
            if (null != (object)lhs) {

                if (null != (object)rhs) {

                    result = Module1.oap(lhs.Native, rhs.Native);
                }
            }
            else {

                result = (null == (object)rhs);
            }

            // Keeps both wrappers reachable until Module1.oap returns, so neither can be collected
            // while its pointer is in use.
            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);

            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(OmneoRstpPortStateInformation lhs, OmneoRstpPortStateInformation rhs) {

            return !(lhs == rhs);
        }
        #endregion

        #region Private members
    
        protected unsafe global::OmneoRstpPortStateInformation* Native => m_native;

        [SecurityCritical()]
        private unsafe global::OmneoRstpPortStateInformation* m_native;

        #endregion
    }
}

#endregion
