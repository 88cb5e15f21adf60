/*
 * Wraps an RSTP port state record that lives in unmanaged memory allocated through NativeModule,
 * behind a serializable managed class. The managed object keeps only the m_native pointer. Every
 * property, hash and serialization read goes straight to the native fields and then calls
 * GC.KeepAlive, so the wrapper stays reachable during the read. Equals and != both route through
 * operator ==, which hands the comparison to NativeModule. GetObjectData writes six named values,
 * and the protected constructor reads the same names back to build a fresh native record.
 */
namespace Ixdalin.Omneo.DataTypes.Diagnostics
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.Serialization;
    using System.Runtime.ExceptionServices;
    
    using Oca.Occ.DataTypes;
    
    
    [Serializable]
    public sealed partial class OmneoRstpPortStateInformation : ISerializable
    {
        /// <summary>
        /// Points at the unmanaged record that holds every field value; no managed copy of the
        /// fields is kept. It stays null when the native allocator returns null.
        /// </summary>
        private unsafe global::Natives.OmneoRstpPortStateInformation* m_native;
        
        #region Standard CS boilerplate
        
        #region ISerializable Members
        
        /// <summary>
        /// Deserialization constructor. All six values are read from info before any native
        /// allocation, so a missing or mistyped entry throws while there is still nothing to free.
        /// The key strings must match those written by GetObjectData exactly, including the
        /// spelling Linkup.
        /// </summary>
        protected OmneoRstpPortStateInformation(SerializationInfo info, StreamingContext context)
        {
            unsafe
            {
                m_native = null;
                global::Natives.OmneoRstpPortStateInformation* temp = null;
                
                OcaBoolean linkUpManaged = (OcaBoolean)info.GetValue("Linkup", typeof(OcaBoolean));
                OcaUint32 priorityManaged = (OcaUint32)info.GetValue("Priority", typeof(OcaUint32));
                OmneoRstpPortState stateManaged = (OmneoRstpPortState)info.GetValue("PortState", typeof(OmneoRstpPortState));
                OcaUint32 portPathCostManaged = (OcaUint32)info.GetValue("PortPathCost", typeof(OcaUint32));
                OmneoRstpPortRole roleManaged = (OmneoRstpPortRole)info.GetValue("PortRole", typeof(OmneoRstpPortRole));
                OcaUint32 secsSinceLastChangeManaged = (OcaUint32)info.GetValue("SecsSinceLastChange", typeof(OcaUint32));
                
                // allocOk becomes true only after the native constructor has returned. If @new or
                // the construct call throws, the finally block still sees false and deletes temp.
                bool allocOk = false; try
                {
                    // Allocates a raw block of fixed size, which
                    // ConstructOmneoRstpPortStateInformation then initialises in place; its return
                    // value becomes m_native.
                    temp = (global::Natives.OmneoRstpPortStateInformation*)NativeModule.@new(28u);
                    if (temp != null)
                    {
                        // Managed OCA values are cast to raw bool and uint, and the two enums are
                        // cast to the native enum types by numeric value.
                        m_native = NativeModule.ConstructOmneoRstpPortStateInformation(temp, (bool)linkUpManaged, (uint)priorityManaged, (global::Natives.OmneoRstpPortState)stateManaged, (uint)portPathCostManaged, (global::Natives.OmneoRstpPortRole)roleManaged, (uint)secsSinceLastChangeManaged);
                    }
                    else
                    {
                        // When allocation returns null, construction still completes without an
                        // exception and m_native is left null.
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
        
        public OcaBoolean LinkUp
        {
            get
            {
                unsafe
                {
                    OcaBoolean retVal;
                    
                    // Reads the native field directly on every call, so the value reflects the
                    // native record at that moment.
                    retVal = (OcaBoolean)m_native->m_linkUp;
                    // Keeps this wrapper reachable until the native read has finished; without it
                    // the collector could treat the object as dead while m_native is still being
                    // dereferenced.
                    GC.KeepAlive(this);
                    return retVal;
                }
            }
        }
        public OcaUint32 Priority
        {
            get
            {
                unsafe
                {
                    OcaUint32 retVal;
                    
                    retVal = (OcaUint32)m_native->m_priority;
                    GC.KeepAlive(this);
                    return retVal;
                }
            }
        }
        public OmneoRstpPortState State
        {
            get
            {
                unsafe
                {
                    OmneoRstpPortState retVal;
                    
                    // The native enum is cast to the managed enum by number, so the two enum
                    // definitions must keep matching values.
                    retVal = (OmneoRstpPortState)m_native->m_state;
                    GC.KeepAlive(this);
                    return retVal;
                }
            }
        }
        public OcaUint32 PortPathCost
        {
            get
            {
                unsafe
                {
                    OcaUint32 retVal;
                    
                    retVal = (OcaUint32)m_native->m_portPathCost;
                    GC.KeepAlive(this);
                    return retVal;
                }
            }
        }
        public OmneoRstpPortRole Role
        {
            get
            {
                unsafe
                {
                    OmneoRstpPortRole retVal;
                    
                    retVal = (OmneoRstpPortRole)m_native->m_portRole;
                    GC.KeepAlive(this);
                    return retVal;
                }
            }
        }
        public OcaUint32 SecsSinceLastChange
        {
            get
            {
                unsafe
                {
                    OcaUint32 retVal;
                    
                    retVal = (OcaUint32)m_native->m_secsSinceLastChange;
                    GC.KeepAlive(this);
                    return retVal;
                }
            }
        }

        #region Standard Methods
        
        /// <summary>
        /// Returns false for null or for any object of another type, because the as cast then
        /// yields null. Otherwise it defers to operator ==, so two distinct instances whose native
        /// contents match are equal.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
            unsafe
            {
                bool retVal;
                
                OmneoRstpPortStateInformation other = obj as OmneoRstpPortStateInformation;
                // This goes through the overloaded != and ==. With a null left operand, == reduces
                // to a null test on other, so the result is true exactly when other is non-null.
                retVal = ((OmneoRstpPortStateInformation)null != other);
                if (retVal)
                {
                    retVal = (this == other);
                }
                return retVal;
            }
        }

        /// <summary>
        /// XORs the hashes of all six native fields. XOR is order-free and self-cancelling: if
        /// Priority and PortPathCost hold the same value and OcaUint32 hashes equal values alike,
        /// those two contribute nothing.
        /// </summary>
        public sealed override int GetHashCode()
        {
            unsafe
            {
                int retVal;
                int tempHash1;
                int tempHash2;
                int tempHash3;
                int tempHash4;
                
                OcaBoolean hashLinkUp;
                OcaUint32 hashPriority;
                OmneoRstpPortState hashState;
                OcaUint32 hashPortPathCost;
                OmneoRstpPortRole hashRole;
                OcaUint32 hashSecsSinceLastChange;
                
                hashLinkUp = (OcaBoolean)m_native->m_linkUp;
                hashPriority = (OcaUint32)m_native->m_priority;
                hashState = (OmneoRstpPortState)m_native->m_state;
                hashPortPathCost = (OcaUint32)m_native->m_portPathCost;
                hashRole = (OmneoRstpPortRole)m_native->m_portRole;
                hashSecsSinceLastChange = (OcaUint32)m_native->m_secsSinceLastChange;
                // Every field is copied into a local before this call, so the hash arithmetic that
                // follows needs no further native access.
                GC.KeepAlive(this);
                // The enums are cast to int first, so the hash is taken from their numeric values.
                tempHash1 = ((int)hashRole).GetHashCode() ^ ((int)hashState).GetHashCode();
                tempHash2 = hashSecsSinceLastChange.GetHashCode() ^ tempHash1;
                tempHash3 = hashPortPathCost.GetHashCode() ^ tempHash2;
                tempHash4 = hashPriority.GetHashCode() ^ tempHash3;
                retVal = hashLinkUp.GetHashCode() ^ tempHash4;
                return retVal;
            }
        }
        
        /// <summary>
        /// Writes the six field values under the keys the serialization constructor reads; renaming
        /// a key on one side breaks the round trip. Only values are stored, never the pointer.
        /// </summary>
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            unsafe
            {
                OcaBoolean hashLinkUp;
                OcaUint32 hashPriority;
                OmneoRstpPortState hashState;
                OcaUint32 hashPortPathCost;
                OmneoRstpPortRole hashRole;
                OcaUint32 hashSecsSinceLastChange;
                
                hashLinkUp = (OcaBoolean)m_native->m_linkUp;
                info.AddValue("Linkup", hashLinkUp);
                hashPriority = (OcaUint32)m_native->m_priority;
                info.AddValue("Priority", hashPriority);
                hashState = (OmneoRstpPortState)m_native->m_state;
                info.AddValue("PortState", hashState);
                hashPortPathCost = (OcaUint32)m_native->m_portPathCost;
                info.AddValue("PortPathCost", hashPortPathCost);
                hashRole = (OmneoRstpPortRole)m_native->m_portRole;
                info.AddValue("PortRole", hashRole);
                hashSecsSinceLastChange = (OcaUint32)m_native->m_secsSinceLastChange;
                info.AddValue("SecsSinceLastChange", hashSecsSinceLastChange);
                GC.KeepAlive(this);
            }
        }
        
        /// <summary>
        /// Returns the m_native pointer unchanged. The constructors of the neighbor discovery
        /// wrappers use the same pattern on OcaString to hand a native record to NativeModule.
        /// </summary>
        [SpecialName]
        public unsafe global::Natives.OmneoRstpPortStateInformation* op_Implicit()
        {
            // implemented due to the weird way C++.net handles implicit conversion operators
            return this.m_native;
        }

        /// <summary>
        /// Wraps an existing native pointer through the constructor that takes one; this operator
        /// does no allocation of its own.
        /// </summary>
        public static unsafe explicit operator OmneoRstpPortStateInformation(global::Natives.OmneoRstpPortStateInformation* value)
        {
            return new OmneoRstpPortStateInformation(value);
        }

        /// <summary>
        /// Null-aware equality: two nulls give true and exactly one null gives false. Two non-null
        /// operands are compared by NativeModule on their native records rather than by reference.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool operator ==(OmneoRstpPortStateInformation lhs, OmneoRstpPortStateInformation rhs)
        {
            bool retVal = false;
                if (null != (object)lhs)
                {
                    if (null != (object)rhs)
                    {
                        retVal = NativeModule.OmneoRstpPortStateInformationEquals(lhs.Native, rhs.Native);
                    }
                }
                else
                {
                    retVal = (null == (object)rhs);
                }
            // Both operands are kept reachable until the native comparison has finished with their
            // pointers.
            GC.KeepAlive(lhs);
                GC.KeepAlive(rhs);
            return retVal;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(OmneoRstpPortStateInformation lhs, OmneoRstpPortStateInformation rhs)
        {
            // Defined as the negation of ==, so it shares the same null rules and the same native
            // comparison.
            return (false == (lhs == rhs));
        }
        
        /// <summary>
        /// Gives subclasses and the equality operator access to the pointer without exposing it
        /// publicly.
        /// </summary>
        protected unsafe global::Natives.OmneoRstpPortStateInformation* Native
        {
            get
            {
                return m_native;
            }
        }

        /// <summary>
        /// Calls ReleaseNative only when disposing is false; a call with true does nothing here.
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
