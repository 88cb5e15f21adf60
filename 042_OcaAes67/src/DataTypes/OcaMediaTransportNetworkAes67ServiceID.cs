/*
 * Wraps a native AES67 service identifier, built from a single string, in a managed serializable
 * type. Both constructors allocate a native block through Module1, build the identifier in place
 * with ConstructServiceID and keep the pointer in m_native. The string is serialized under the key
 * DeviceName and read back from that same key, although the public constructor parameter and the
 * property are called the service name. Equality is decided by a native comparison and hashing
 * uses ServiceName. Dispose releases the native record before the base class disposes.
 */
using System;
using Oca.Ocp1;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.DataTypes;
using System.Runtime.Serialization;
namespace Oca.Aes67.DataTypes {
    using OcaString = Oca.Occ.DataTypes.OcaString;
    using OcaApplicationNetworkServiceID = Oca.Occ.DataTypes.Network.OcaApplicationNetworkServiceID;
    /// <summary>OcaMediaTransportNetworkAes67ServiceID class</summary>
    /// <remarks>None</remarks>
    [Serializable]
    public sealed partial class OcaMediaTransportNetworkAes67ServiceID : OcaApplicationNetworkServiceID
    {
        /// <summary>Deserialization Constructor</summary>
        /// <remarks>None</remarks>
        /// <param name="info"></param>
        /// <param name="context"></param>
        unsafe protected OcaMediaTransportNetworkAes67ServiceID(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            // m_native is cleared first, so a failure in GetValue or ConstructServiceID leaves it
            // null.
            m_native=null;
            // Throws if no DeviceName value was stored; GetObjectData writes that key from
            // ServiceName.
            OcaString DeviceName = (OcaString)info.GetValue("DeviceName", typeof(OcaString));
            // As with the other types, sixteen bytes are freed in the finally block only if ConstructServiceID
            // throws. A null allocation leaves m_native null.
            var tmpm_native = (global::OcaMediaTransportNetworkAes67ServiceID*)Module1.@new(16U);
            bool constructed = false;
            global::OcaMediaTransportNetworkAes67ServiceID* native;
            try
            {
                if(null != tmpm_native)
                {
                native = Module1.ConstructServiceID(tmpm_native,(global::OcaString*)DeviceName.op_Implicit());
                } else
                native = null;
                constructed = true;
            }
            finally
            {
                if(!constructed)
                Module1.delete((void*)tmpm_native,16U);
            }
            m_native = native;
            // Keeps the string wrapper alive until ConstructServiceID has finished reading the
            // pointer taken from op_Implicit.
            GC.KeepAlive(DeviceName);
        }
        /// <summary>OcaMediaTransportNetworkAes67ServiceID constructor</summary>
        /// <remarks>None</remarks>
        /// <param name="serviceName"></param>
        unsafe public OcaMediaTransportNetworkAes67ServiceID(OcaString serviceName)
        {
            m_native=null;
            // A null name is rejected before allocation, so nothing needs freeing on this path.
            if(null == serviceName)
            {
                throw new System.ArgumentNullException("serviceName");
            }
            var tmpm_native = (global::OcaMediaTransportNetworkAes67ServiceID*)Module1.@new(16U);
            bool constructed = false;
            global::OcaMediaTransportNetworkAes67ServiceID* native;
            try
            {
                if(null != tmpm_native)
                {
                native = Module1.ConstructServiceID(tmpm_native,(global::OcaString*)serviceName.op_Implicit());
                } else
                native = null;
                constructed = true;
            }
            finally
            {
                if(!constructed)
                Module1.delete((void*)tmpm_native,16U);
            }
            m_native = native;
            GC.KeepAlive(serviceName);
        }
        /// <summary>Compares references or values of OcaMediaTransportNetworkAes67ServiceID</summary>
        /// <remarks>None</remarks>
        /// <param name="obj">reference or value to compare</param>
        /// <returns>bool</returns>
        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
            // Null or any other type gives false. Otherwise operator == decides by comparing the
            // native records.
            bool _ret;
            var objOcaMediaTransportNetworkAes67ServiceID = obj as OcaMediaTransportNetworkAes67ServiceID;
            _ret = null != objOcaMediaTransportNetworkAes67ServiceID;
            if(_ret)
            {
                _ret = this == objOcaMediaTransportNetworkAes67ServiceID;
            }
            return _ret;
        }
        /// <summary>Determines the hash code</summary>
        /// <remarks>None</remarks>
        /// <returns>int 32 bit hash</returns>
        public sealed override int GetHashCode()
        {
            // Hashes only ServiceName, the one value this type is built from.
            return ServiceName.GetHashCode();
        }
        /// <summary>Serializes an instance of OcaMediaTransportNetworkAes67ServiceID</summary>
        /// <remarks>None</remarks>
        /// <param name="info"></param>
        /// <param name="context"></param>
        public sealed override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            // The key must stay DeviceName so the deserialization constructor finds it. Renaming
            // only one side would make reading back throw.
            info.AddValue("DeviceName", ServiceName);
        }
        /// <summary>
        /// Returns the stored pointer itself, not a copy.
        /// </summary>
        unsafe public global::OcaMediaTransportNetworkAes67ServiceID* op_Implicit()
        {
            return m_native;
        }
        unsafe public static explicit operator OcaMediaTransportNetworkAes67ServiceID(global::OcaMediaTransportNetworkAes67ServiceID* value)
        {
            return new OcaMediaTransportNetworkAes67ServiceID(value);
        }
        [return: MarshalAs(UnmanagedType.U1)]
        unsafe public static bool operator ==(OcaMediaTransportNetworkAes67ServiceID lhs, OcaMediaTransportNetworkAes67ServiceID rhs)
        {
            // Two nulls are equal and exactly one null is not. Two non-null wrappers are compared
            // by ServiceIDEquals on their native records, cast to the base service-ID type. The
            // object casts keep the null tests from calling this operator again.
            bool _ret = false;
            if(null != (object)lhs)
            {
                if(null != (object)rhs)
                {
                {
                _ret = Module1.ServiceIDEquals((global::OcaApplicationNetworkServiceID*)lhs.m_native,(global::OcaApplicationNetworkServiceID*)rhs.m_native);
                }
                }
            }
            else
            {
                if(null != (object)rhs)
                {
                }
                else
                {
                    _ret = true;
                }
            }
            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);
            return _ret;
        }
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator!=(OcaMediaTransportNetworkAes67ServiceID lhs, OcaMediaTransportNetworkAes67ServiceID rhs)
        {
            // Negation of ==, so the same null rules apply.
            return !(lhs == rhs);
        }
        [HandleProcessCorruptedStateExceptions]
        protected sealed override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Both the explicit dispose path and the finalizer path release native memory here.
            {
                // ReleaseNative runs first, and the finally block still hands disposing to the
                // base class if it throws.
                try
                {
                    ReleaseNative();
                } 
                finally
                {
                    base.Dispose(disposing);
                }
            }
        }
    }
}
