/*
 * Wraps a native CRC value in a serializable managed class backed by a 40-byte native block. Each
 * constructor allocates the block with Module1.@new and fills it through Module1.nzp, either from
 * a 32-bit value or from another instance's block. If that call throws, the constructor frees the
 * block with Module1.delete. The Crc property reads the value back through Module1.nzr and feeds
 * both GetHashCode and GetObjectData. Equality goes through Module1.nzt on the native blocks.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Security;
using System.Runtime.Serialization;

#region Visual C++ Type Mapping

namespace Ixdalin.Omneo.DataTypes {

    [Serializable()]
    public sealed partial class OmneoCrc : ISerializable {

        #region Constructors

        protected unsafe OmneoCrc(SerializationInfo info, StreamingContext context) {

            m_native = null;

            Oca.Occ.DataTypes.OcaUint32 crc = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("Crc", typeof(Oca.Occ.DataTypes.OcaUint32));

            global::OmneoCrc* tmp = (global::OmneoCrc*)Module1.@new(40ul);

            try {

                m_native = (tmp != null) ? Module1.nzp(tmp, (uint)crc) : null;
            }
            catch {
                // The 40-byte size here must match the one passed to Module1.@new.
                Module1.delete(tmp, 40ul);
                throw;
            }
        }

        public unsafe OmneoCrc(OmneoCrc source) {

            m_native = null;

            if (null == source) {
                throw new ArgumentNullException("source");
            }

            global::OmneoCrc* tmp = (global::OmneoCrc*)Module1.@new(40ul);

            try {

                // The copy gets its own block, filled from source's block by the pointer overload
                // of Module1.nzp.
                m_native = (tmp != null) ? Module1.nzp(tmp, source.m_native) : null;
            }
            catch {
                Module1.delete(tmp, 40ul);
                throw;
            }

            GC.KeepAlive(source);
        }

        /// <summary>
        /// Converts crc to uint for Module1.nzp. A null allocation leaves m_native null.
        /// </summary>
        public unsafe OmneoCrc(Oca.Occ.DataTypes.OcaUint32 crc) {

            m_native = null;

            global::OmneoCrc* tmp = (global::OmneoCrc*)Module1.@new(40ul);

            try {

                m_native = (tmp != null) ? Module1.nzp(tmp, (uint)crc) : null;
            }
            catch {
                Module1.delete(tmp, 40ul);
                throw;
            }
        }
        #endregion

        #region Properties

        public unsafe Oca.Occ.DataTypes.OcaUint32 Crc {
            get {
                // Reads from the native block, then keeps this reachable until the read has
                // finished.
                Oca.Occ.DataTypes.OcaUint32 tmp = (Oca.Occ.DataTypes.OcaUint32)Module1.nzr(m_native);
                GC.KeepAlive(this);
                return tmp;
            }
        }
        #endregion

        #region Methods

        [return: MarshalAs(UnmanagedType.U1)]
        public override sealed bool Equals(object obj) {
            bool result;

            OmneoCrc rhs = obj as OmneoCrc;

            result = (null != rhs);

            if (result) {
                result = (this == (OmneoCrc) rhs);
            }

            return result;
        }

        public override sealed int GetHashCode() {
            // Hashes only the Crc value, so two wrappers holding the same number hash alike.
            Oca.Occ.DataTypes.OcaUint32 tmp = Crc;

            return tmp.GetHashCode();
        }

        [SecurityCritical()]
        public void GetObjectData(SerializationInfo info, StreamingContext context) {
            if (null != info) {
                // Stored under "Crc", the key the serialization constructor reads.
                Oca.Occ.DataTypes.OcaUint32 tmp = Crc;
                info.AddValue("Crc", (object) tmp);
            }
        }

        [SpecialName()]
        public unsafe global::OmneoCrc* op_Implicit() {
            return m_native;
        }

        public static unsafe explicit operator OmneoCrc(global::OmneoCrc* value) {
            return new OmneoCrc(value);
        }
        #endregion

        #region Operators

        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool operator ==(OmneoCrc lhs, OmneoCrc rhs) {
            bool result = false;

            if (null != (object)lhs) {
                if (null != (object)rhs) {
                    // Uses m_native directly. Both nulls compare equal, and one null compares
                    // unequal.
                    result = Module1.nzt(lhs.m_native, rhs.m_native);
                }
            }
            else {
                result = (null == (object)rhs);
            }

            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);

            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(OmneoCrc lhs, OmneoCrc rhs) {
            return !(lhs == rhs);
        }
        #endregion

        #region Private members

        [SecurityCritical()]
        private unsafe global::OmneoCrc* m_native;

        #endregion
    }
}

#endregion
