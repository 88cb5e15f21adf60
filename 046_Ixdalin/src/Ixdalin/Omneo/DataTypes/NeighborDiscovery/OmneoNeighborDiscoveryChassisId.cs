/*
 * Wraps a native neighbor discovery chassis ID in a serializable managed class; the ID consists of
 * a subtype enum and an OcaString value. Both public and deserialization construction allocate a
 * fixed-size native block and initialise it through NativeModule. The string is passed as the
 * OcaString's own native pointer. The subtype is read from the native record, and equality is
 * delegated to NativeModule through operator ==. Hashing and serialization combine the native
 * subtype with the ChassisId property.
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
    public sealed partial class OmneoNeighborDiscoveryChassisId : ISerializable
    {
        /// <summary>
        /// Unmanaged record holding the subtype and chassis ID; it is null if the native allocator
        /// returned null.
        /// </summary>
        private unsafe global::Natives.OmneoNeighborDiscoveryChassisId* m_native;
        
        #region Standard CS boilerplate
        
        #region ISerializable Members
        
        /// <summary>
        /// Reads Type and ChassisId before allocating, so a missing entry throws while nothing
        /// needs freeing. If the stored ChassisId is null, the op_Implicit call throws inside the
        /// try and the finally frees temp.
        /// </summary>
        protected OmneoNeighborDiscoveryChassisId(SerializationInfo info, StreamingContext context)
        {
            unsafe
            {
                m_native = null;
                global::Natives.OmneoNeighborDiscoveryChassisId* temp = null;
                
                OmneoNeighborDiscoveryChassisIdSubType typeManaged = (OmneoNeighborDiscoveryChassisIdSubType)info.GetValue("Type", typeof(OmneoNeighborDiscoveryChassisIdSubType));
                OcaString chassisId_OcaStringManaged = (OcaString)info.GetValue("ChassisId", typeof(OcaString));
                
                // allocOk is set only after the native constructor returns, so any throw between
                // allocation and that point leads to temp being deleted.
                bool allocOk = false; try
                {
                    temp = (global::Natives.OmneoNeighborDiscoveryChassisId*)NativeModule.@new(40u);
                    if (temp != null)
                    {
                        // The subtype is cast to the native enum by value, and the string goes in
                        // as the OcaString's native pointer.
                        m_native = NativeModule.ConstructOmneoNeighborDiscoveryChassisId(temp, (global::Natives.OmneoNeighborDiscoveryChassisIdSubType)typeManaged, (global::OcaString*)chassisId_OcaStringManaged.op_Implicit());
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
        /// Rejects a null chassisId before any native memory is allocated.
        /// </summary>
        public OmneoNeighborDiscoveryChassisId(OmneoNeighborDiscoveryChassisIdSubType type, OcaString chassisId)
        {
            if (null == (object)chassisId)
            {
                throw new ArgumentNullException("chassisId");
            }
            unsafe
            {
                m_native = null;
                global::Natives.OmneoNeighborDiscoveryChassisId* temp = null;
                bool allocOk = false; try
                {
                    temp = (global::Natives.OmneoNeighborDiscoveryChassisId*)NativeModule.@new(40u);
                    if (temp != null)
                    {
                        // Native construction reads chassisId through its native pointer, which is
                        // why chassisId must stay alive until this call returns.
                        m_native = NativeModule.ConstructOmneoNeighborDiscoveryChassisId(temp, (global::Natives.OmneoNeighborDiscoveryChassisIdSubType)type, (global::OcaString*)chassisId.op_Implicit());
                    }
                    else
                    {
                        m_native = null;
                    }
                    allocOk = true;
                }
                finally
                {
                    // Unlike the deserialization path, this also checks temp for null, so delete
                    // is called only on a block that was actually allocated.
                    if (!allocOk && temp != null)
                    {
                        // We must free this memory to prevent a native memory leak
                        NativeModule.delete(temp);
                    }
                }
            }
            // Keeps the caller's OcaString reachable until after its native pointer has been used
            // by the construct call.
            GC.KeepAlive(chassisId);
        }
        public OmneoNeighborDiscoveryChassisIdSubType ChassisIdSubType
        {
            get
            {
                unsafe
                {
                    OmneoNeighborDiscoveryChassisIdSubType retVal;
                    
                    // Reads the subtype from the native record and casts it to the managed enum by
                    // number.
                    retVal = (OmneoNeighborDiscoveryChassisIdSubType)m_native->m_chassis_id_subtype;
                    GC.KeepAlive(this);
                    return retVal;
                }
            }
        }

        #region Standard Methods
        
        /// <summary>
        /// Returns false for null or for an object of another type. Otherwise the result comes from
        /// operator ==, which compares native contents.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
            unsafe
            {
                bool retVal;
                
                OmneoNeighborDiscoveryChassisId other = obj as OmneoNeighborDiscoveryChassisId;
                retVal = ((OmneoNeighborDiscoveryChassisId)null != other);
                if (retVal)
                {
                    retVal = (this == other);
                }
                return retVal;
            }
        }

        /// <summary>
        /// XORs the subtype's numeric hash with the ChassisId hash. For example, subtype value 0
        /// hashes as 0, so the result then equals the ChassisId hash alone.
        /// </summary>
        public sealed override int GetHashCode()
        {
            unsafe
            {
                int retVal;
                
                OmneoNeighborDiscoveryChassisIdSubType hashType_id;
                
                hashType_id = (OmneoNeighborDiscoveryChassisIdSubType)m_native->m_chassis_id_subtype;
                GC.KeepAlive(this);
                retVal = ((int)hashType_id).GetHashCode() ^ ChassisId.GetHashCode();
                return retVal;
            }
        }
        
        /// <summary>
        /// Writes Type and ChassisId, the same keys the serialization constructor reads back.
        /// </summary>
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            unsafe
            {
                OmneoNeighborDiscoveryChassisIdSubType typeManaged;
                typeManaged = (OmneoNeighborDiscoveryChassisIdSubType)m_native->m_chassis_id_subtype;
                GC.KeepAlive(this);
                info.AddValue("Type", typeManaged);
                info.AddValue("ChassisId", this.ChassisId);
            }
        }
        
        /// <summary>
        /// Returns m_native as is, so this ID can be passed into native calls the same way
        /// OcaString is passed here.
        /// </summary>
        [SpecialName]
        public unsafe global::Natives.OmneoNeighborDiscoveryChassisId* op_Implicit()
        {
            // implemented due to the weird way C++.net handles implicit conversion operators
            return this.m_native;
        }

        /// <summary>
        /// Wraps an existing native pointer through the constructor that takes one; no allocation
        /// happens in this operator.
        /// </summary>
        public static unsafe explicit operator OmneoNeighborDiscoveryChassisId(global::Natives.OmneoNeighborDiscoveryChassisId* value)
        {
            return new OmneoNeighborDiscoveryChassisId(value);
        }

        /// <summary>
        /// Both null gives true and one null gives false. Two non-null operands go to
        /// NativeModule.OmneoNeighborDiscoveryChassisIdEquals with their native pointers.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool operator ==(OmneoNeighborDiscoveryChassisId lhs, OmneoNeighborDiscoveryChassisId rhs)
        {
            bool retVal = false;
            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                {
                    retVal = NativeModule.OmneoNeighborDiscoveryChassisIdEquals(lhs.Native, rhs.Native);
                }
            }
            else
            {
                retVal = (null == (object)rhs);
            }
            // Both operands stay reachable until the native comparison has returned.
            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);
            return retVal;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(OmneoNeighborDiscoveryChassisId lhs, OmneoNeighborDiscoveryChassisId rhs)
        {
            return (false == (lhs == rhs));
        }
        
        protected unsafe global::Natives.OmneoNeighborDiscoveryChassisId* Native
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
