/*
 * Holds seven 32-bit neighbor discovery protocol counters in a 32-byte native block and exposes
 * them as read-only OcaUint32 properties: transmitted, received, discarded, unrecognized, aged
 * out, inserted and deleted. The deserialization constructor allocates the block with Module1.@new
 * and fills it through ConstructProtocolStatistics, freeing it again if that throws. Equality goes
 * to the native ProtocolStatisticsEqual. GetObjectData writes the counters under the keys the
 * constructor reads back.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.Serialization;

namespace Ixdalin.Omneo.DataTypes.NeighborDiscovery
{
    [Serializable]
    public sealed partial class OmneoNeighborDiscoveryProtocolStatistics : ISerializable
    {
        protected unsafe OmneoNeighborDiscoveryProtocolStatistics(SerializationInfo info, StreamingContext context)
        {
            // Reads the seven counters by key, in the order that ConstructProtocolStatistics takes
            // them. Each key must match the one written in GetObjectData, or GetValue throws
            // during deserialization.
            Oca.Occ.DataTypes.OcaUint32 transmitted = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("Transmitted", typeof (Oca.Occ.DataTypes.OcaUint32));
            Oca.Occ.DataTypes.OcaUint32 received = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("Received", typeof (Oca.Occ.DataTypes.OcaUint32));
            Oca.Occ.DataTypes.OcaUint32 discarded = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("Discarded", typeof (Oca.Occ.DataTypes.OcaUint32));
            Oca.Occ.DataTypes.OcaUint32 unrecognized = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("Unrecognized", typeof (Oca.Occ.DataTypes.OcaUint32));
            Oca.Occ.DataTypes.OcaUint32 agedout = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("Agedout", typeof (Oca.Occ.DataTypes.OcaUint32));
            Oca.Occ.DataTypes.OcaUint32 inserted = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("Inserted", typeof (Oca.Occ.DataTypes.OcaUint32));
            Oca.Occ.DataTypes.OcaUint32 deleted = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("Deleted", typeof (Oca.Occ.DataTypes.OcaUint32));

            m_native = (global::Natives.OmneoNeighborDiscoveryProtocolStatistics*)global::Module1.@new(32u);
            try
            {
                // Each OcaUint32 is cast to uint for the native call. Construction runs only when
                // allocation succeeded, and its returned pointer replaces m_native.
                if (m_native != null)
                    m_native = (global::Natives.OmneoNeighborDiscoveryProtocolStatistics*)global::Module1.ConstructProtocolStatistics(m_native, (uint)transmitted, (uint)received, (uint)discarded, (uint)unrecognized, (uint)agedout, (uint)inserted, (uint)deleted);
            }
            catch
            {
                // When construction throws, the block is freed and m_native cleared before
                // rethrowing, so no half-built record is left referenced.
                global::Module1.delete((void*)m_native);
                m_native = null;
                throw;
            }
        }

        public unsafe Oca.Occ.DataTypes.OcaUint32 Transmitted
        {
            get
            {
                // Reads the counter from native memory on every call, so the value reflects the
                // block's contents at the moment of the call.
                var result = (Oca.Occ.DataTypes.OcaUint32)(m_native->m_transmitted);

                // Keeps the wrapper alive until after the read, so the object is not collected
                // while its native block is still being accessed.
                GC.KeepAlive(this);
                return result;
            }

        }
        
        public unsafe Oca.Occ.DataTypes.OcaUint32 Received
        {
            get
            {
                var result = (Oca.Occ.DataTypes.OcaUint32)(m_native->m_received);

                GC.KeepAlive(this);
                return result;
            }

        }
        
        public unsafe Oca.Occ.DataTypes.OcaUint32 Discarded
        {
            get
            {
                var result = (Oca.Occ.DataTypes.OcaUint32)(m_native->m_discarded);

                GC.KeepAlive(this);
                return result;
            }

        }
        
        public unsafe Oca.Occ.DataTypes.OcaUint32 Unrecognized
        {
            get
            {
                var result = (Oca.Occ.DataTypes.OcaUint32)(m_native->m_unrecognized);

                GC.KeepAlive(this);
                return result;
            }

        }
        
        public unsafe Oca.Occ.DataTypes.OcaUint32 Agedout
        {
            get
            {
                var result = (Oca.Occ.DataTypes.OcaUint32)(m_native->m_agedout);

                GC.KeepAlive(this);
                return result;
            }

        }
        
        public unsafe Oca.Occ.DataTypes.OcaUint32 Inserted
        {
            get
            {
                var result = (Oca.Occ.DataTypes.OcaUint32)(m_native->m_inserted);

                GC.KeepAlive(this);
                return result;
            }

        }
        
        public unsafe Oca.Occ.DataTypes.OcaUint32 Deleted
        {
            get
            {
                var result = (Oca.Occ.DataTypes.OcaUint32)(m_native->m_deleted);

                GC.KeepAlive(this);
                return result;
            }

        }
        

        public override bool Equals(object obj)
        {
            OmneoNeighborDiscoveryProtocolStatistics tobj = obj as OmneoNeighborDiscoveryProtocolStatistics;
            // Through the overloaded !=, a null argument or one of a different type gives false
            // before the native comparison runs.
            return ((OmneoNeighborDiscoveryProtocolStatistics)null != tobj) && (this == tobj);
        }

        public override int GetHashCode()
        {
            // XORs the hashes of all seven counters, so two counters with equal hashes cancel each
            // other out. The final ^ 0 changes nothing.
            return Transmitted.GetHashCode() ^
            Received.GetHashCode() ^
            Discarded.GetHashCode() ^
            Unrecognized.GetHashCode() ^
            Agedout.GetHashCode() ^
            Inserted.GetHashCode() ^
            Deleted.GetHashCode() ^
            0;
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // The key strings here and in the deserialization constructor form the serialized
            // layout, so both lists must change together.
            info.AddValue("Transmitted", (object)Transmitted);
            info.AddValue("Received", (object)Received);
            info.AddValue("Discarded", (object)Discarded);
            info.AddValue("Unrecognized", (object)Unrecognized);
            info.AddValue("Agedout", (object)Agedout);
            info.AddValue("Inserted", (object)Inserted);
            info.AddValue("Deleted", (object)Deleted);
        }

        [SpecialName]
        public unsafe global::Natives.OmneoNeighborDiscoveryProtocolStatistics* op_Implicit()
        {
            // Returns the raw pointer held in m_native, which is null when allocation or
            // construction failed.
            return m_native;
        }

        public static unsafe explicit operator OmneoNeighborDiscoveryProtocolStatistics(global::Natives.OmneoNeighborDiscoveryProtocolStatistics* value)
        {
            // Wraps an existing native record through the constructor that takes a pointer. The
            // list converters use the same kind of conversion for port records.
            return new OmneoNeighborDiscoveryProtocolStatistics((global::Natives.OmneoNeighborDiscoveryProtocolStatistics*)value);
        }

        /// <summary>
        /// Both null gives true and one null gives false. Two instances are compared by
        /// ProtocolStatisticsEqual on their native blocks, and both operands are kept alive until
        /// that call has returned.
        /// </summary>
        public static unsafe bool operator ==(OmneoNeighborDiscoveryProtocolStatistics lhs, OmneoNeighborDiscoveryProtocolStatistics rhs)
        {
            bool result = false;

            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                      result = global::Module1.ProtocolStatisticsEqual(lhs.Native, rhs.Native);
            }
            else
            {
                result = (null == (object)rhs);
            }

            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);
            return result;
        }

        public static bool operator !=(OmneoNeighborDiscoveryProtocolStatistics lhs, OmneoNeighborDiscoveryProtocolStatistics rhs)
        {
            return !(lhs == rhs);
        }

        protected unsafe global::Natives.OmneoNeighborDiscoveryProtocolStatistics* Native
        {
            get
            {
                // Gives the equality operator access to the native record of each operand.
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
        /// Native record pointer. It is null if allocation returned null or construction threw.
        /// </summary>
        private unsafe global::Natives.OmneoNeighborDiscoveryProtocolStatistics* m_native;
    }
}
