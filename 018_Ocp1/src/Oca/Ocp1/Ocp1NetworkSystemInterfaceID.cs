/*
 * Wraps a native OCP.1 network interface record and reads its fields on demand: index, subnet mask
 * length, link state, adapter speed, IP parameter type and MAC address. Every getter reads
 * straight from the native pointer and then keeps the wrapper alive until that read is done.
 * Equality is decided by a native comparison of the two pointers, and `GetHashCode` XORs the
 * property hashes. Serialization writes base data first and then each field under a fixed key
 * name. `op_Implicit` and the explicit operator move between this wrapper and the raw native
 * pointer, and `Dispose(bool)` releases the native record before disposing the base class.
 */
using Ocp1Library;
using System.Runtime.Serialization;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Network;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using System;


namespace Oca.Ocp1
{
    /// <summary>
    ///   OCA_CONN_INTERFACEID format and access to components
    /// </summary>
    [Serializable]
    public sealed partial class Ocp1NetworkSystemInterfaceID : Oca.Occ.DataTypes.Network.OcaNetworkSystemInterfaceID
    {

        /// <summary>
        /// Read from the native record on every access and converted to `OcaUint32`.
        /// </summary>
        public Oca.Occ.DataTypes.OcaUint32 InterfaceIndex
        {
            get
            {
                unsafe
                {
                    OcaUint32 __native_result__;
                    __native_result__ = (OcaUint32)Ocp1NetworkSystemInterfaceIDAccess.Get_InterfaceIndex(
                        m_native);
                    // Holds the wrapper reachable until the native getter returns, so finalization
                    // cannot release the record during the read.
                    System.GC.KeepAlive(this);
                    return __native_result__;
                }
            }
        }

        public Oca.Occ.DataTypes.OcaUint8 SubnetMaskLength
        {
            get
            {
                unsafe
                {
                    OcaUint8 __native_result__;
                    __native_result__ = (OcaUint8)Ocp1NetworkSystemInterfaceIDAccess.Get_SubnetMaskLength(
                        m_native);
                    System.GC.KeepAlive(this);
                    return __native_result__;
                }
            }
        }

        public Oca.Occ.DataTypes.OcaBoolean LinkUp
        {
            get
            {
                unsafe
                {
                    OcaBoolean __native_result__;
                    __native_result__ = (OcaBoolean)Ocp1NetworkSystemInterfaceIDAccess.Get_LinkUp(
                        m_native);
                    System.GC.KeepAlive(this);
                    return __native_result__;
                }
            }
        }

        public Oca.Occ.DataTypes.OcaUint64 AdapterSpeed
        {
            get
            {
                unsafe
                {
                    OcaUint64 __native_result__;
                    __native_result__ = (OcaUint64)Ocp1NetworkSystemInterfaceIDAccess.Get_AdapterSpeed(
                        m_native);
                    System.GC.KeepAlive(this);
                    return __native_result__;
                }
            }
        }

        /// <summary>
        /// The native enum is cast through `int`, so a raw value such as `0x02` becomes
        /// `Ocp1IPParametersType.Dhcp`; a value outside 0–3 passes through unchecked as an unnamed
        /// enum value.
        /// </summary>
        public Oca.Ocp1.Ocp1IPParametersType IpParametersType
        {
            get
            {
                unsafe
                {
                    Ocp1IPParametersType __native_result__;
                    __native_result__ = Ocp1NetworkSystemInterfaceIDAccess.Get_IpParametersType(
                        m_native);
                    System.GC.KeepAlive(this);
                    return (Ocp1IPParametersType)(int)__native_result__;
                }
            }
        }

        /// <summary>
        /// Returned as a fixed-length blob converted from the native value by
        /// `mx.ConvertNativeToManaged`.
        /// </summary>
        public Oca.Occ.DataTypes.OcaBlobFixedLen MacAddress
        {
            get
            {
                unsafe
                {
                    OcaBlobFixedLen __native_result__;
                    __native_result__ = mx.ConvertNativeToManaged(
                        Ocp1NetworkSystemInterfaceIDAccess.Get_MacAddress(
                            m_native));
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
            // The `as` cast yields null both for a null argument and for any other type, and both
            // of those cases return false below.
            Ocp1NetworkSystemInterfaceID other = obj as  Ocp1NetworkSystemInterfaceID;
            if (other == null) return false;
            // Delegates to `operator ==`, so `Equals` and `==` always agree.
            return this == (Ocp1NetworkSystemInterfaceID)other;
        }

        /// <summary>
        ///   Gets a hash code for this object.
        /// </summary>
        /// <returns>
        ///   A hash value that can be used to uniquely identify the object.
        /// </returns>
        public override int GetHashCode()
        {
            // Each property is read through a separate native call. XOR combines their hashes
            // without regard to order, so objects that compare equal produce the same hash as long
            // as each property's own hash is consistent.
            return InterfaceIndex.GetHashCode()
                ^ SubnetMaskLength.GetHashCode()
                ^ LinkUp.GetHashCode()
                ^ AdapterSpeed.GetHashCode()
                ^ ((int)this.IpParametersType).GetHashCode()
                ^ IpAddress.GetHashCode()
                ^ DefaultGateway.GetHashCode()
                ^ DnsServer.GetHashCode()
                ^ DnsDomainName.GetHashCode()
                ^ MacAddress.GetHashCode();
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
            // Base data is written first; the keys used below, such as "InterfaceIndex" and
            // "MacAddress", are what a reader must look up, so renaming a key breaks existing
            // serialized data.
            base.GetObjectData(info, context);
            {
                // The typed local fixes the static type of the stored value as `OcaUint32` before
                // it is added.
                Oca.Occ.DataTypes.OcaUint32 ___InterfaceIndex__;
                ___InterfaceIndex__ = this.InterfaceIndex;
                info.AddValue("InterfaceIndex", ___InterfaceIndex__);
            }
            info.AddValue("IPAddress", this.IpAddress);
            {
                Oca.Occ.DataTypes.OcaUint8 ___SubnetMaskLength__;
                ___SubnetMaskLength__ = this.SubnetMaskLength;
                info.AddValue("SubnetMaskLength", ___SubnetMaskLength__);
            }
            info.AddValue("DefaultGateway", this.DefaultGateway);
            info.AddValue("DnsServer", this.DnsServer);
            info.AddValue("DnsDomainName", this.DnsDomainName);
            {
                Oca.Occ.DataTypes.OcaBoolean ___LinkUp__;
                ___LinkUp__ = this.LinkUp;
                info.AddValue("LinkUp", ___LinkUp__);
            }
            {
                Oca.Occ.DataTypes.OcaUint64 ___AdapterSpeed__;
                ___AdapterSpeed__ = this.AdapterSpeed;
                info.AddValue("AdapterSpeed", ___AdapterSpeed__);
            }
            // Stored as the enum value itself, not as its underlying byte.
            info.AddValue("IpParametersType", this.IpParametersType);
            info.AddValue("MacAddress", this.MacAddress);
        }
        /// <summary>
        /// Returns the raw native pointer without transferring ownership; it is valid only while
        /// this wrapper is alive and not yet disposed.
        /// </summary>
        public unsafe global::Ocp1NetworkSystemInterfaceID * op_Implicit()
        {
            return m_native;
        }
        /// <summary>
        /// Creates a new wrapper around an existing native pointer through the constructor that
        /// takes a pointer.
        /// </summary>
        public unsafe static explicit operator Ocp1NetworkSystemInterfaceID(
            global::Ocp1NetworkSystemInterfaceID* value)
        {
            return new Ocp1NetworkSystemInterfaceID(
                value);
        }
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe static bool operator == (
            Ocp1NetworkSystemInterfaceID lhs,
            Ocp1NetworkSystemInterfaceID rhs)
        {
            bool ___result__ = false;
            // Null handling: (null, null) gives true, (null, x) and (x, null) give false, and only
            // two non-null objects reach the native comparison.
            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                {
                    // Both sides are cast to the native base record type, which the native
                    // equality function compares.
                    ___result__ = (bool)OcaONetworkSystemInterfaceID_op_Equ_ax2_p8T0_Ocp1NetworkSystemInterfaceID_com_p8T0_Ocp1NetworkSystemInterfaceIDAccessOp.Call(
                        (global::OcaNetworkSystemInterfaceID*)lhs.m_native,
                        (global::OcaNetworkSystemInterfaceID*)rhs.m_native
                        );
                }
            }
            else
            {
                var _equLeftNull = true;
                // Reached only when `lhs` is null, so the result is true exactly when `rhs` is
                // null as well.
                var _equRightNull = (null == (object)rhs);
                ___result__ = (bool)(_equLeftNull && _equRightNull);
            }
            // Both operands stay reachable until after the native comparison has used their
            // pointers.
            System.GC.KeepAlive((object)lhs);
            System.GC.KeepAlive((object)rhs);
            return ___result__;
        }


        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe static bool operator != (
            Ocp1NetworkSystemInterfaceID lhs,
            Ocp1NetworkSystemInterfaceID rhs)
        {
            // Defined as the negation of `==`, so it follows the same null rules: (null, null)
            // gives false.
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
                    // On the finalizer path only the native record is released, and the base class
                    // is then disposed with `false` in the `finally` block.
                    OcaONetworkSystemInterfaceIDRelease_Wrapper();
                }
                finally
                {
                    // Base class's disposal method is called last
                    base.Dispose(false);
                }
            }
            else
            {
                // The explicit dispose path performs the same release, and `base.Dispose(true)`
                // runs in the `finally` block even if the release throws.
                try
                {
                    OcaONetworkSystemInterfaceIDRelease_Wrapper();
                }
                finally
                {
                    // Base class's disposal method is called last
                    base.Dispose(true);
                }
            }
        }
    }
}
