using Ocp1Library;
using System.Runtime.Serialization;
using Oca.Occ.DataTypes;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using System;


namespace Oca.Ocp1
{
    /// <summary>
    ///   OCA_CONN_DESTADDRESS component of a destination address - typical IP or hostname.
    /// </summary>
    [Serializable]
    public sealed partial class Ocp1NetworkAddress : Oca.Occ.DataTypes.Network.OcaNetworkAddress
    {
        /// <summary>
        ///   Constructs a NetworkAddress from serialized data.
        /// </summary>
        /// <param name="info">the SerializationInfo to populate with data.</param>
        /// <param name="context">the source (see StreamingContext) for this serialization.</param>
        protected Ocp1NetworkAddress(SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        {
            // Rebuilds the native address from the two values written by GetObjectData; the key
            // names must stay in step with it.
            unsafe
            {
                m_native = (global::Ocp1NetworkAddress*)0;
                global::Ocp1NetworkAddress* wrappedValue;
            Oca.Occ.DataTypes.OcaString ___DestinationHostOrIPAddress__;
                ___DestinationHostOrIPAddress__ = (Oca.Occ.DataTypes.OcaString)info.GetValue("DestHostOrIP",
                    typeof(Oca.Occ.DataTypes.OcaString));;
            Oca.Occ.DataTypes.OcaUint16 ___Port__;
                ___Port__ = (Oca.Occ.DataTypes.OcaUint16)info.GetValue("Port",
                    typeof(Oca.Occ.DataTypes.OcaUint16));;
                    // Only raw storage is allocated here; the constructor call below initializes
                    // it in place.
                    var nativePtr = (global::Ocp1NetworkAddress *)OcaONetworkAddress_Constructor(sizeof(
                        global::Ocp1NetworkAddress));
                try
                {
                    // If allocation fails, the result is a null m_native rather than an exception,
                    // and later getters will dereference null.
                    wrappedValue = (nativePtr == null) ? (global::Ocp1NetworkAddress *)0 : OcaONetworkAddress_Constructor_ax2_ocaANetworkAddress_oclString_ax2_ocaAUint16AccessOp.Call(
                        nativePtr,
                        (global::OcaString *)___DestinationHostOrIPAddress__.op_Implicit(),
                        ___Port__
                        );
                }
                catch (Exception)
                {
                    // Frees the raw storage when in-place construction throws, so a failed
                    // constructor leaks nothing.
                    OcaONetworkAddress_Delete(nativePtr);
                    throw;
                }
                m_native = wrappedValue;
                // The string's native pointer was passed to the constructor, so the managed string
                // must stay alive until that call is done.
                System.GC.KeepAlive(___DestinationHostOrIPAddress__);
            }
        }
        /// <summary>
        ///   Constructs a NetworkAddress using explicitly typed parameters.
        /// </summary>
        /// <param name="destHostOrIPAddress">the destination hostname or IP address.</param>
        /// <param name="port">the destination port.</param>
        public Ocp1NetworkAddress(
            Oca.Occ.DataTypes.OcaString destHostOrIPAddress, 
            Oca.Occ.DataTypes.OcaUint16 port)
        {
            unsafe
            {
                m_native = (global::Ocp1NetworkAddress*)0;
                global::Ocp1NetworkAddress* wrappedValue;
                // Checked before allocating, so a null argument never leaves native storage to
                // free.
                if (null == (object)destHostOrIPAddress)
                {
                    throw new ArgumentNullException("destHostOrIPAddress");
                }
                    var nativePtr = (global::Ocp1NetworkAddress *)OcaONetworkAddress_Constructor(sizeof(
                        global::Ocp1NetworkAddress));
                try
                {
                    wrappedValue = (nativePtr == null) ? (global::Ocp1NetworkAddress *)0 : OcaONetworkAddress_Constructor_ax2_ocaANetworkAddress_oclString_ax2_ocaAUint16AccessOp.Call(
                        nativePtr,
                        (global::OcaString *)destHostOrIPAddress.op_Implicit(),
                        port
                        );
                }
                catch (Exception)
                {
                    OcaONetworkAddress_Delete(nativePtr);
                    throw;
                }
                m_native = wrappedValue;
                // Keeps the string alive until native construction has consumed its pointer.
                System.GC.KeepAlive(destHostOrIPAddress);
            }
        }



        /// <summary>
        ///   OCA_CONN_PORT component of an OCA_CONN_DESTADDRESS
        /// </summary>
        public Oca.Occ.DataTypes.OcaUint16 Port
        {
            get
            {
                unsafe
                {
                    OcaUint16 __native_result__;
                    __native_result__ = (OcaUint16)OcaNetworkAddressAccess.Get_Port(
                        m_native);
                    System.GC.KeepAlive(this);
                    return __native_result__;
                }
            }
        }

        /// <summary>
        ///   Equality
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public override bool Equals(object obj)
        {
            // Any type other than Ocp1NetworkAddress, or null, compares unequal.
            Ocp1NetworkAddress other = obj as  Ocp1NetworkAddress;
            if (other == null) return false;
            return this == (Ocp1NetworkAddress)other;
        }

        /// <summary>
        ///   Gets a hash code for this object.
        /// </summary>
        /// <returns>
        ///   A hash value that can be used to uniquely identify the object.
        /// </returns>
        public override int GetHashCode()
        {
            // Combines the same fields the native equality compares, so equal addresses produce
            // equal hashes.
            return DestinationHostOrIPAddress.GetHashCode()
                ^ Port.GetHashCode();
        }

        /// <summary>
        ///   Specifies the target object that is serializing and serialization 
        ///   context information.
        /// </summary>
        /// <param name="info">Receives the serialized data as SerializationInfo type.</param>
        /// <param name="context">Describes the source and destination of the state of an object.</param>
        public override void GetObjectData(
            System.Runtime.Serialization.SerializationInfo info, 
            System.Runtime.Serialization.StreamingContext context)
        {
            base.GetObjectData(info, context);
            // The key names "DestHostOrIP" and "Port" must match the ones the deserializing
            // constructor reads.
            info.AddValue("DestHostOrIP", this.DestinationHostOrIPAddress);
            {
                Oca.Occ.DataTypes.OcaUint16 ___Port__;
                ___Port__ = this.Port;
                info.AddValue("Port", ___Port__);
            }
        }
        /// <summary>
        /// Returns the borrowed native pointer; it stays valid only while this wrapper is alive and
        /// not disposed.
        /// </summary>
        public unsafe global::Ocp1NetworkAddress * op_Implicit()
        {
            return m_native;
        }
        public unsafe static explicit operator Ocp1NetworkAddress(
            global::Ocp1NetworkAddress* value)
        {
            return new Ocp1NetworkAddress(
                value);
        }
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe static bool operator == (
            Ocp1NetworkAddress lhs,
            Ocp1NetworkAddress rhs)
        {
            // Both null gives true, exactly one null gives false, and two non-null values are
            // compared natively.
            bool ___result__ = false;
            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                {
                    ___result__ = (bool)OcaONetworkAddress_op_Equ_ax2_p8T0_Ocp1NetworkAddress_com_p8T0_Ocp1NetworkAddressAccessOp.Call(
                        (global::OcaNetworkAddress*)lhs.m_native,
                        (global::OcaNetworkAddress*)rhs.m_native
                        );
                }
            }
            else
            {
                var _equLeftNull = true;
                var _equRightNull = (null == (object)rhs);
                ___result__ = (bool)(_equLeftNull && _equRightNull);
            }
            // Keeps both operands alive until the native comparison has finished with their
            // pointers.
            System.GC.KeepAlive((object)lhs);
            System.GC.KeepAlive((object)rhs);
            return ___result__;
        }


        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe static bool operator != (
            Ocp1NetworkAddress lhs,
            Ocp1NetworkAddress rhs)
        {
            // Defined through == so the two operators can never disagree.
            return !(lhs == rhs);
        }

        // Disposer called by Dispose() and Finalize().
        [HandleProcessCorruptedStateExceptions]
        protected sealed override void Dispose(
            [MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Release all unmanaged objects owned by this class.
            if (!disposing)
            {
                // When is Dispose(false) ever called?  At finalization...
                // and the Finalizer doesn't run while managed callbacks are taking place
                // nor does Finalize() ever run in the middle of a managed-to-native transition.
                // So, we know that at such a time, releasing unmanaged memory is safe here.
                // It is not safe, however, to dispose of any managed/embedded objects.
                try
                {
                    // The finally block makes sure base disposal still runs if the native release
                    // throws.
                    OcaONetworkAddressRelease_Wrapper();
                }
                finally
                {
                    // Base class's disposal method is called last
                    base.Dispose(false);
                }
            }
            else
            {
                try
                {
                    OcaONetworkAddressRelease_Wrapper();
                }
                finally
                {
                    base.Dispose(true);
                }
            }
        }
    }
}
