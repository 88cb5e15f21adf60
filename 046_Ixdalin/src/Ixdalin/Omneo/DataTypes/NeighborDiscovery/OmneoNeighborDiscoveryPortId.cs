/*
 * Wraps a native neighbor discovery port ID in a serializable managed class; the ID is a subtype
 * enum plus an OcaString value. Construction, whether public or through deserialization, allocates
 * a fixed-size native block and fills it through NativeModule, passing the string as the
 * OcaString's native pointer. The subtype is read from the native record on each access. Equality
 * is delegated to NativeModule through operator ==, and hashing and serialization pair the subtype
 * with the PortId property.
 */
namespace Ixdalin.Omneo.DataTypes.NeighborDiscovery
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.Serialization;
    using System.Runtime.ExceptionServices;
    
    using Oca.Occ.DataTypes;
    
    
    [Serializable]
    public sealed partial class OmneoNeighborDiscoveryPortId : ISerializable
    {
        /// <summary>
        /// Unmanaged record holding the subtype and port ID; it is null if allocation returned
        /// null.
        /// </summary>
        private unsafe global::Natives.OmneoNeighborDiscoveryPortId* m_native;
        
        #region Standard CS boilerplate
        
        #region ISerializable Members
        
        /// <summary>
        /// Reads Type and PortId first, so a missing entry throws before allocation. A null stored
        /// PortId makes op_Implicit throw inside the try, and the finally then deletes temp.
        /// </summary>
        protected OmneoNeighborDiscoveryPortId(SerializationInfo info, StreamingContext context)
        {
            unsafe
            {
                m_native = null;
                global::Natives.OmneoNeighborDiscoveryPortId* temp = null;
                
                OmneoNeighborDiscoveryPortIdSubType typeManaged = (OmneoNeighborDiscoveryPortIdSubType)info.GetValue("Type", typeof(OmneoNeighborDiscoveryPortIdSubType));
                OcaString portId_OcaStringManaged = (OcaString)info.GetValue("PortId", typeof(OcaString));
                
                // allocOk turns true only after construction succeeds, so a throw from @new or the
                // construct call leads to the block being freed.
                bool allocOk = false; try
                {
                    temp = (global::Natives.OmneoNeighborDiscoveryPortId*)NativeModule.@new(40u);
                    if (temp != null)
                    {
                        m_native = NativeModule.ConstructOmneoNeighborDiscoveryPortId(temp, (global::Natives.OmneoNeighborDiscoveryPortIdSubType)typeManaged, (global::OcaString*)portId_OcaStringManaged.op_Implicit());
                    }
                    else
                    {
                        m_native = null;
                    }
                    allocOk = true;
                }
                finally
                {
                    if (!allocOk)
                    {
                        // We must free this memory to prevent a native memory leak
                        NativeModule.delete(temp);
                    }
                }
            }
        }
        
        #endregion
        
        #endregion
        
        /// <summary>
        /// A null portId is rejected before any native memory is allocated.
        /// </summary>
        public OmneoNeighborDiscoveryPortId(OmneoNeighborDiscoveryPortIdSubType portIdSubType, OcaString portId)
        {
            if (null == (object)portId)
            {
                throw new ArgumentNullException("portId");
            }
            unsafe
            {
                m_native = null;
                global::Natives.OmneoNeighborDiscoveryPortId* temp = null;
                bool allocOk = false; try
                {
                    temp = (global::Natives.OmneoNeighborDiscoveryPortId*)NativeModule.@new(40u);
                    if (temp != null)
                    {
                        // The subtype is converted to the native enum by numeric value, and portId
                        // is handed over as its native pointer.
                        m_native = NativeModule.ConstructOmneoNeighborDiscoveryPortId(temp, (global::Natives.OmneoNeighborDiscoveryPortIdSubType)portIdSubType, (global::OcaString*)portId.op_Implicit());
                    }
                    else
                    {
                        m_native = null;
                    }
                    allocOk = true;
                }
                finally
                {
                    // Frees only a block that was actually allocated, and only if construction did
                    // not complete.
                    if (!allocOk && temp != null)
                    {
                        // We must free this memory to prevent a native memory leak
                        NativeModule.delete(temp);
                    }
                }
            }
            // Holds portId alive until the native constructor has finished reading through its
            // pointer.
            GC.KeepAlive(portId);
        }
        public OmneoNeighborDiscoveryPortIdSubType PortIdSubType
        {
            get
            {
                unsafe
                {
                    OmneoNeighborDiscoveryPortIdSubType retVal;
                    
                    // Reads the subtype from the native record and casts it to the managed enum by
                    // number.
                    retVal = (OmneoNeighborDiscoveryPortIdSubType)m_native->m_port_id_subtype;
                    GC.KeepAlive(this);
                    return retVal;
                }
            }
        }

        #region Standard Methods
        
        /// <summary>
        /// Returns false for null or for a non-matching type; otherwise the result comes from
        /// operator ==.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
            unsafe
            {
                bool retVal;
                
                OmneoNeighborDiscoveryPortId other = obj as OmneoNeighborDiscoveryPortId;
                retVal = ((OmneoNeighborDiscoveryPortId)null != other);
                if (retVal)
                {
                    retVal = (this == other);
                }
                return retVal;
            }
        }

        /// <summary>
        /// XORs the subtype's numeric hash with the PortId hash, so two IDs with the same string
        /// but different subtypes usually hash differently.
        /// </summary>
        public sealed override int GetHashCode()
        {
            unsafe
            {
                int retVal;
                
                OmneoNeighborDiscoveryPortIdSubType hashType_id;
                
                hashType_id = (OmneoNeighborDiscoveryPortIdSubType)m_native->m_port_id_subtype;
                GC.KeepAlive(this);
                retVal = ((int)hashType_id).GetHashCode() ^ PortId.GetHashCode();
                return retVal;
            }
        }
        
        /// <summary>
        /// Stores Type and PortId under the keys that the serialization constructor expects.
        /// </summary>
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            unsafe
            {
                OmneoNeighborDiscoveryPortIdSubType typeManaged;
                typeManaged = (OmneoNeighborDiscoveryPortIdSubType)m_native->m_port_id_subtype;
                GC.KeepAlive(this);
                info.AddValue("Type", typeManaged);
                info.AddValue("PortId", this.PortId);
            }
        }
        
        /// <summary>
        /// Returns the stored native pointer so that this ID can be handed to NativeModule calls.
        /// </summary>
        [SpecialName]
        public unsafe global::Natives.OmneoNeighborDiscoveryPortId* op_Implicit()
        {
            // implemented due to the weird way C++.net handles implicit conversion operators
            return this.m_native;
        }

        /// <summary>
        /// Builds a new wrapper around an existing native pointer; nothing is allocated here.
        /// </summary>
        public static unsafe explicit operator OmneoNeighborDiscoveryPortId(global::Natives.OmneoNeighborDiscoveryPortId* value)
        {
            return new OmneoNeighborDiscoveryPortId(value);
        }

        /// <summary>
        /// Two nulls are equal and a single null is unequal. Non-null operands are compared by
        /// NativeModule on their native records.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool operator ==(OmneoNeighborDiscoveryPortId lhs, OmneoNeighborDiscoveryPortId rhs)
        {
            bool retVal = false;
            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                {
                    retVal = NativeModule.OmneoNeighborDiscoveryPortIdEquals(lhs.Native, rhs.Native);
                }
            }
            else
            {
                retVal = (null == (object)rhs);
            }
            // Both operands stay reachable until the native comparison is done.
            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);
            return retVal;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(OmneoNeighborDiscoveryPortId lhs, OmneoNeighborDiscoveryPortId rhs)
        {
            return (false == (lhs == rhs));
        }
        
        protected unsafe global::Natives.OmneoNeighborDiscoveryPortId* Native
        {
            get
            {
                return m_native;
            }
        }

        /// <summary>
        /// Calls ReleaseNative only when disposing is false.
        /// </summary>
        [HandleProcessCorruptedStateExceptionsAttribute()]
        protected void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (!disposing)
            {
                ReleaseNative();
            }
        }
        
        #endregion
    }
}
