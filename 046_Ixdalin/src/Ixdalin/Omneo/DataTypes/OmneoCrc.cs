/*
 * Holds a 32-bit CRC value in a native record, allocated through NativeModule, behind a
 * serializable managed class. Both constructors allocate a fixed-size block and initialise it with
 * ConstructOmneoCrc. The Crc property reads the value back through a NativeModule getter rather
 * than a direct field access. Hashing and serialization use only that property, and equality goes
 * through operator == to a native comparison.
 */
namespace Ixdalin.Omneo.DataTypes
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.Serialization;
    using System.Runtime.ExceptionServices;
    
    using Oca.Occ.DataTypes;
    
    
    /// <summary>
    /// Represents an Omneo Cyclic Redundancy Check.
    /// </summary>
    [Serializable]
    public sealed partial class OmneoCrc : ISerializable
    {
        /// <summary>
        /// Marked NonSerialized so the pointer itself is never written; only the CRC value travels,
        /// through GetObjectData.
        /// </summary>
        [NonSerialized]
        private unsafe global::Natives.OmneoCrc* m_native;
        
        #region Standard CS boilerplate
        
        #region ISerializable Members
        
        /// <summary>
        /// Reads the Crc value before allocating, so a missing entry throws while nothing needs
        /// freeing.
        /// </summary>
        protected OmneoCrc(SerializationInfo info, StreamingContext context)
        {
            unsafe
            {
                m_native = null;
                global::Natives.OmneoCrc* temp = null;
                
                OcaUint32 crcManaged = (OcaUint32)info.GetValue("Crc", typeof(OcaUint32));
                
                // allocOk is set only after ConstructOmneoCrc returns, so a throw during
                // allocation or construction frees temp in the finally block.
                bool allocOk = false; try
                {
                    temp = (global::Natives.OmneoCrc*)NativeModule.@new(20u);
                    if (temp != null)
                    {
                        m_native = NativeModule.ConstructOmneoCrc(temp, (uint)crcManaged);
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
        /// Any 32-bit value is accepted, including 0; it is stored in a newly allocated native
        /// record.
        /// </summary>
        public OmneoCrc(OcaUint32 crc)
        {
            unsafe
            {
                m_native = null;
                global::Natives.OmneoCrc* temp = null;

                bool allocOk = false; try
                {
                    temp = (global::Natives.OmneoCrc*)NativeModule.@new(20u);
                    if (temp != null)
                    {
                        m_native = NativeModule.ConstructOmneoCrc(temp, (uint)crc);
                    }
                    else
                    {
                        m_native = null;
                    }
                    allocOk = true;
                }
                finally
                {
                    // Deletes only a block that was allocated, and only when construction did not
                    // finish.
                    if (!allocOk && temp != null)
                    {
                        // We must free this memory to prevent a native memory leak
                        NativeModule.delete(temp);
                    }
                }
            }
        }
        
        public OcaUint32 Crc
        {
            get
            {
                unsafe
                {
                    OcaUint32 retVal;
                    
                    // Fetches the value through NativeModule.GetOmneoCrcValue, unlike the wrappers
                    // above, which read native fields directly.
                    retVal = (OcaUint32)NativeModule.GetOmneoCrcValue(m_native);
                    GC.KeepAlive(this);
                    return retVal;
                }
            }
        }

        #region Standard Methods
        
        /// <summary>
        /// Returns false for null or for any non-OmneoCrc object; otherwise the result is decided
        /// by operator ==.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
            unsafe
            {
                bool retVal;
                
                OmneoCrc other = obj as OmneoCrc;
                retVal = ((OmneoCrc)null != other);
                if (retVal)
                {
                    retVal = (this == other);
                }
                return retVal;
            }
        }

        /// <summary>
        /// The hash is just the hash of the CRC value, so two instances holding 0x1234 hash alike.
        /// The Crc getter already calls KeepAlive.
        /// </summary>
        public sealed override int GetHashCode()
        {
            unsafe
            {
                int retVal;
                
                OcaUint32 hash_crc;
                
                hash_crc = this.Crc;
                retVal = hash_crc.GetHashCode();
                return retVal;
            }
        }
        
        /// <summary>
        /// Writes only the CRC, boxed as object, under the key Crc that the serialization
        /// constructor reads.
        /// </summary>
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            unsafe
            {
                info.AddValue("Crc", (object)this.Crc);
            }
        }
        
        /// <summary>
        /// Returns the stored native pointer so the CRC can be passed into native calls.
        /// </summary>
        [SpecialName]
        public unsafe global::Natives.OmneoCrc* op_Implicit()
        {
            // implemented due to the weird way C++.net handles implicit conversion operators
            return this.m_native;
        }

        /// <summary>
        /// Wraps an existing native pointer through the pointer-taking constructor, without
        /// allocating.
        /// </summary>
        public static unsafe explicit operator OmneoCrc(global::Natives.OmneoCrc* value)
        {
            return new OmneoCrc(value);
        }

        /// <summary>
        /// Two nulls are equal and one null is unequal. Two non-null operands are compared by
        /// NativeModule.OmneoCrcEquals on their native records.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool operator ==(OmneoCrc lhs, OmneoCrc rhs)
        {
            bool retVal = false;
            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                {
                    retVal = NativeModule.OmneoCrcEquals(lhs.m_native, rhs.m_native);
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
        public static bool operator !=(OmneoCrc lhs, OmneoCrc rhs)
        {
            return (false == (lhs == rhs));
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
