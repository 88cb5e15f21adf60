/*
 * Wraps a 32-byte native network address object, keeps its pointer in m_native, and adds
 * serialization, equality and disposal on top of the base network address type. Each constructor
 * allocates the raw block with Module1.@new and builds the native object in place. It frees that
 * block in a finally only when construction threw. Port is read back from the native object, and
 * equality defers to a native comparison of the two objects. GetObjectData writes Host and Port so
 * that the protected serialization constructor can rebuild a native object from them.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Network;

using System.Runtime.Serialization;
using System.Security.Permissions;

namespace Ixdalin.Omneo.DataTypes.Network
{
    [Serializable]
    public sealed partial class OmneoNetworkAddress : Oca.Occ.DataTypes.Network.OcaNetworkAddress
    {
      /// <summary>
      /// Rebuilds the native object from the "Host" and "Port" entries that GetObjectData stores;
      /// if an entry is missing, GetValue throws before anything is allocated.
      /// </summary>
      protected unsafe OmneoNetworkAddress(SerializationInfo info, StreamingContext context)
        : base(info, context)
      {
        m_native = null;
        Oca.Occ.DataTypes.OcaString host = (Oca.Occ.DataTypes.OcaString)info.GetValue("Host", typeof(Oca.Occ.DataTypes.OcaString));
        OcaUint16 port = (OcaUint16)info.GetValue("Port", typeof(OcaUint16));
        // Allocates raw storage only; the same size, 32, is passed to delete if construction
        // fails.
        var nativeReturn = (global::Natives.OmneoNetworkAddress*)Module1.@new(32ul);
        var safeReturn = false;
        global::Natives.OmneoNetworkAddress* cppReturn;
        try
        {
          // A null allocation is not treated as an error: cppReturn becomes null and the wrapper
          // ends up with no native object.
          if (null != nativeReturn)
          {
            cppReturn = Module1.OmneoNetworkAddressConstruct(nativeReturn, (OcaString*)host.op_Implicit(), (ushort)port);
            safeReturn = true;
          }
          else
          {
            cppReturn = null;
            safeReturn = true;
          }
        }
        finally
        {
          // safeReturn is still false only when the construct call threw, so the raw block is
          // freed and the exception propagates.
          if (!safeReturn)
          {
            Module1.delete((void*)nativeReturn, 32ul);
          }
        }
        m_native = cppReturn;
        // host handed its native string pointer to the construct call, so it is kept reachable
        // until that call has returned.
        GC.KeepAlive(host);
      }


        /// <summary>
        /// Copies source by constructing a new native object in a freshly allocated block from
        /// source.m_native.
        /// </summary>
        public unsafe OmneoNetworkAddress(OmneoNetworkAddress source)
        {
          m_native = null;
          if(null == (object)source)
            throw new ArgumentNullException("source");
          var nativeReturn = (global::Natives.OmneoNetworkAddress*)Module1.@new(32ul);
          var safeReturn = false;
          global::Natives.OmneoNetworkAddress* cppReturn;
          try
          {
            if (null != nativeReturn)
            {
              cppReturn = Module1.OmneoNetworkAddressConstruct(nativeReturn, source.m_native);
              safeReturn = true;
            }
            else
            {
              cppReturn = null;
              safeReturn = true;
            }
          }
          finally
          {
            if (!safeReturn)
            {
              Module1.delete((void*)nativeReturn, 32ul);
            }
          }
          m_native = cppReturn;
          // Keeps source, and so the native object behind source.m_native, alive until the copy
          // construction has finished.
          GC.KeepAlive(source);
        }
        public unsafe OmneoNetworkAddress(Oca.Occ.DataTypes.OcaString host, OcaUint16 port)
        {
          m_native = null;

          // Throws before allocating when host is null, so nothing has to be freed.
          if(null == (object)host)
            throw new ArgumentNullException("host");

          var nativeReturn = (global::Natives.OmneoNetworkAddress*)Module1.@new(32ul);
          var safeReturn = false;
          global::Natives.OmneoNetworkAddress* cppReturn;
          try
          {
            if (null != nativeReturn)
            {
              cppReturn = Module1.OmneoNetworkAddressConstruct(nativeReturn, (OcaString*)host.op_Implicit(), (ushort)port);
              safeReturn = true;
            }
            else
            {
              cppReturn = null;
              safeReturn = true;
            }
          }
          finally
          {
            if (!safeReturn)
            {
              Module1.delete((void*)nativeReturn, 32ul);
            }
          }
          m_native = cppReturn;
          GC.KeepAlive(host);
        }

        /// <summary>
        /// Asks the native object for its port on every read rather than caching it.
        /// </summary>
        public unsafe OcaUint16 Port
        {
          get
          {
            var returnValue = (OcaUint16)Module1.OmneoNetworkAddressGetPort(m_native);
            GC.KeepAlive(this); // Keep the object alive until the native function exits
            return returnValue;
          }
        }
        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
          bool returnValue;
          var operand = obj as OmneoNetworkAddress;
          // Any object that is not an OmneoNetworkAddress, including null, is unequal; otherwise
          // the == operator decides.
          returnValue = (OmneoNetworkAddress)null != operand;
          if(returnValue) {
            returnValue = this == operand;
          }
          return returnValue;
        }

         /// <summary>
         /// XORs the Host hash with the Port hash.
         /// </summary>
         public sealed override int GetHashCode()
         {
           var tmpLhs1 = Port;
           return Host.GetHashCode() ^ tmpLhs1.GetHashCode();
         }

        public sealed override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
          // Base data is written first, and Host and Port are then added under the keys the
          // serialization constructor reads, but only when info is not null.
          base.GetObjectData(info, context);
          if(null != info) {
            info.AddValue("Host", Host);
            var tmpInfo1 = Port;
            info.AddValue("Port", tmpInfo1);
          }
        }
        [System.Runtime.CompilerServices.SpecialName]
        public unsafe global::Natives.OmneoNetworkAddress* op_Implicit()
        {
          return m_native;
        }

        /// <summary>
        /// Wraps an existing native pointer through the constructor that takes one.
        /// </summary>
        public static unsafe explicit operator OmneoNetworkAddress(global::Natives.OmneoNetworkAddress* value)
        {
          return new OmneoNetworkAddress(value);
        }
        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool operator ==(OmneoNetworkAddress lhs, OmneoNetworkAddress rhs)
        {
          var equal = false;
          // Two nulls are equal, a single null is unequal, and two non-null addresses are compared
          // natively through their Native pointers viewed as the base address type; for example
          // null == null gives true and x == null gives false.
          if (null != (object)lhs) {
            if (null != (object)rhs) {
              equal = Module1.OcaNetworkAddressEquals((global::OcaNetworkAddress*)lhs.Native, (global::OcaNetworkAddress*)rhs.Native);
            }
          } else {
            equal = (null == (object)rhs);
          }
          GC.KeepAlive(lhs);
          GC.KeepAlive(rhs);
          return equal;
        }
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(OmneoNetworkAddress lhs, OmneoNetworkAddress rhs)
        {
          // Defined as the negation of ==, so the two operators agree in every case, nulls
          // included.
          return (true != (lhs == rhs));
        }

        [HandleProcessCorruptedStateExceptions]
        protected sealed override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
          // Native memory is released here on both the managed dispose and the finalizer path.
          {
            try
            {
              // NativeDispose runs first; base.Dispose sits in finally so the base class is still
              // cleaned up if releasing the native memory throws.
              NativeDispose();
            }
            finally
            {
              base.Dispose(disposing);
            }
          }
        }
    }
}
