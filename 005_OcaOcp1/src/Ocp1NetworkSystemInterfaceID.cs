/*
 * Wraps a native network system interface ID and exposes its values to managed code. The copy
 * constructor allocates raw native storage and builds a native copy of the source in it, freeing
 * the storage if that fails. The scalar properties read straight from that native object, each
 * keeping the instance alive across the call. Equality is decided by the native ZEquals and
 * hashing XORs the property hashes. GetObjectData writes the values under named keys, and Dispose
 * deletes the native object before handing off to the base class.
 */
namespace Oca.Ocp1
{
    using System;
    using System.Runtime.ExceptionServices;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Network;
    using System.Runtime.Serialization;
    using System.Diagnostics.CodeAnalysis;

    /// <summary>
    /// <para>An OcaNetworkSystemInterfaceID is an immutable value object that holds the IP
    /// subnet number and the IP subnet interface index.</para>
    /// </summary>
    [Serializable]
    public sealed partial class Ocp1NetworkSystemInterfaceID : OcaNetworkSystemInterfaceID
    {
        #region Constructors/Destructors

        /// <summary>
        /// Source copy constructor.
        /// </summary>
        /// <param name="source">Source object to initialize from.</param>
        /// <remarks>No exceptions specific to this constructor.</remarks>
        unsafe public Ocp1NetworkSystemInterfaceID(
            Ocp1NetworkSystemInterfaceID source)
            : base()
        {
            // m_native is cleared before the argument check, so a null source leaves the instance
            // with no native object at all.
            m_native = (global::Ocp1NetworkSystemInterfaceID*)0;

            if (null == source)
            {
                throw new System.ArgumentNullException("source");
            }

            global::Ocp1NetworkSystemInterfaceID* tmp = null;
            // ZNewArray returns raw storage the size of the native struct, and
            // ZNewOcp1NetworkSystemInterfaceID then builds the copy inside it. A null return from
            // ZNewArray skips construction and leaves m_native null.
            tmp = (global::Ocp1NetworkSystemInterfaceID*)ZNewArray((uint)sizeof(global::Ocp1NetworkSystemInterfaceID));
            try
            {
                if (null != (void*)tmp)
                {
                    m_native = ZNewOcp1NetworkSystemInterfaceID(
                        tmp,
                        source.m_native);
                }
                else
                {
                    m_native = (global::Ocp1NetworkSystemInterfaceID*)0;
                }
            }
            finally
            {
                // m_native is still null here if allocation failed, construction threw, or
                // construction returned null. In those cases the raw block goes back to
                // ZDeleteArray with the same size so it is not leaked; on success it is left in
                // place for the new native object.
                if (null == (void*)m_native)
                {
                    ZDeleteArray((void*)tmp, (uint)sizeof(global::Ocp1NetworkSystemInterfaceID));
                }
            }

            // Keeps source reachable until after the native copy has read source.m_native, so its
            // finalizer cannot free that memory mid-copy.
            GC.KeepAlive(source);
        }

        #endregion Constructors/Destructors

        #region Public Data Members

        /// <summary>
        /// The index number of the network interface.
        /// </summary>
        unsafe public OcaUint32 InterfaceIndex
        {
            // Every getter here calls the native ZGet function on m_native and then
            // GC.KeepAlive(this). Without that call the instance could be finalized, and its
            // native memory freed, while the getter is still reading it.
            get
            {
                OcaUint32 result = (OcaUint32)ZGetInterfaceIndexNoConst(m_native);
                GC.KeepAlive(this);
                return result;
            }
        }

        /// <summary>
        /// The IP subnet mask length of this listener subnet.
        ///
        /// </summary>
        unsafe public OcaUint8 SubnetMaskLength
        {
            get
            {
                OcaUint8 result = (OcaUint8)ZGetSubnetMaskLengthNoConst(m_native);
                GC.KeepAlive(this);
                return result;
            }
        }

        unsafe public OcaBoolean LinkUp
        {
            get
            {
                OcaBoolean result = (OcaBoolean)ZGetLinkUpNoConst(m_native);
                GC.KeepAlive(this);
                return result;
            }
        }

        unsafe public OcaUint64 AdapterSpeed
        {
            get
            {
                OcaUint64 result = (OcaUint64)ZGetAdapterSpeedNoConst(m_native);
                GC.KeepAlive(this);
                return result;
            }
        }

        unsafe public Ocp1IPParametersType IpParametersType
        {
            get
            {
                // The native value is cast straight to Ocp1IPParametersType, and C# enum casts
                // accept values that match no named member.
                Ocp1IPParametersType result = (Ocp1IPParametersType)ZGetIpParametersTypeNoConst(m_native);
                GC.KeepAlive(this);
                return result;
            }
        }

        #endregion Public Data Members

        #region Overrides

        /// <summary>
        /// Returns false for null or any other type and otherwise defers to operator ==, so Equals
        /// and == agree.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
            bool result = false;
            Ocp1NetworkSystemInterfaceID rhs = obj as Ocp1NetworkSystemInterfaceID;
            result = null != rhs;
            if (result)
            {
                result = this == rhs;
            }

            return result;
        }

        /// <summary>
        /// Combines the hashes of the listed properties with XOR, so term order is irrelevant and
        /// two terms with equal hashes cancel. Any property that returns null makes this throw a
        /// NullReferenceException.
        /// </summary>
        public sealed override int GetHashCode()
        {
            OcaUint32 interfaceIndex = InterfaceIndex;
            OcaUint8 subnetMaskLength = SubnetMaskLength;
            OcaBoolean linkUp = LinkUp;
            OcaUint64 adapterSpeed = AdapterSpeed;

            int result = interfaceIndex.GetHashCode() ^
                subnetMaskLength.GetHashCode() ^
                linkUp.GetHashCode() ^
                adapterSpeed.GetHashCode() ^
                MacAddress.GetHashCode() ^

                ((Ocp1IPParametersType)IpParametersType).GetHashCode() ^
                IpAddress.GetHashCode() ^
                DefaultGateway.GetHashCode() ^
                DnsServer.GetHashCode() ^
                DnsDomainName.GetHashCode();

            return result;
        }

        #endregion Overrides

        #region Public Methods

        /// <summary>
        /// <para>Serialize the state of an OcaNetworkSystemInterfaceID instance</para>
        /// </summary>
        /// <param name="info">
        /// <para>The serialization information object of the instance to be serialized/</para>
        /// </param>
        /// <param name="context">
        /// <para>The stream context.</para>
        /// </param>
        public sealed override void GetObjectData(
            SerializationInfo info,
            StreamingContext context)
        {
            // The base class writes first and is called even when info is null; only this class's
            // own keys are skipped on null.
            base.GetObjectData(info, context);
            if (null != info)
            {
                OcaUint32 interfaceIndex = InterfaceIndex;
                info.AddValue("InterfaceIndex", interfaceIndex);
                // The key names here, including IPAddress, DnsServer and IpParametersType, are
                // what any reader of the serialized data must look up, so they must stay fixed
                // once data has been written.
                info.AddValue("IPAddress", IpAddress);
                OcaUint8 subnetMaskLength = SubnetMaskLength;
                info.AddValue("SubnetMaskLength", subnetMaskLength);
                info.AddValue("DefaultGateway", DefaultGateway);
                info.AddValue("DnsServer", DnsServer);
                info.AddValue("DnsDomainName", DnsDomainName);
                OcaBoolean linkUp = LinkUp;
                info.AddValue("LinkUp", linkUp);
                OcaUint64 adapterSpeed = AdapterSpeed;
                info.AddValue("AdapterSpeed", adapterSpeed);
                info.AddValue("IpParametersType", IpParametersType);
                info.AddValue("MacAddress", MacAddress);
            }
        }

        #endregion Public Methods

        #region Implicit Conversions

        /// <summary>
        /// Creates a new managed wrapper around the given native pointer through the pointer-taking
        /// constructor.
        /// </summary>
        unsafe public static explicit operator Ocp1NetworkSystemInterfaceID(
            global::Ocp1NetworkSystemInterfaceID* value)
        {
            return new Ocp1NetworkSystemInterfaceID(value);
        }

        #endregion Implicit Conversions

        #region Internal Accessors

        /// <summary>
        /// Internal accessor.
        /// </summary>
        /// <returns>Native pointer.</returns>
        /// <remarks>No exceptions specific to this method.</remarks>
        unsafe public global::Ocp1NetworkSystemInterfaceID* op_Implicit()
        {
            // No GC.KeepAlive guards this pointer, so callers must keep the instance alive while
            // they use it.
            return m_native;
        }

        /// <summary>
        /// Returns true if two OcaNetworkSystemInterfaceID instances are equal.
        /// <remarks>No exceptions specific to this method.</remarks>
        /// </summary>
        /// <param name="lhs">left hand side operand</param>
        /// <param name="rhs">rhs hand side operand</param>
        [return: MarshalAs(UnmanagedType.U1)]
        unsafe public static bool operator ==(
            Oca.Ocp1.Ocp1NetworkSystemInterfaceID lhs,
            Oca.Ocp1.Ocp1NetworkSystemInterfaceID rhs)
        {
            bool result = false;
            // Null on both sides yields true and null on one side yields false. Only two non-null
            // operands reach the native comparison, cast to the base native ID type.
            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                {
                    result = ZEquals((global::OcaNetworkSystemInterfaceID*)lhs.m_native, (global::OcaNetworkSystemInterfaceID*)rhs.m_native);
                }
            }
            else
            {
                result = (null == (object)rhs);
            }

            // Held until ZEquals returns, so neither operand's finalizer can free the native data
            // being compared.
            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);

            return result;
        }

        /// <summary>
        /// Returns true if two OcaNetworkSystemInterfaceID instances are not equal.
        /// <remarks>No exceptions specific to this method.</remarks>
        /// </summary>
        /// <param name="lhs">left hand side operand</param>
        /// <param name="rhs">rhs hand side operand</param>
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(Ocp1NetworkSystemInterfaceID lhs, Ocp1NetworkSystemInterfaceID rhs)
        {
            // Negates operator ==, so null handling is the same for both operators.
            return !(lhs == rhs);
        }

        #endregion Internal Accessors

        #region Internal/Private

        [HandleProcessCorruptedStateExceptions]
        protected sealed override void Dispose(
            [MarshalAs(UnmanagedType.U1)]bool bDisposing)
        {
            // Native memory is released on both the dispose and the finalizer paths.
            try
            {
                // The finally block hands bDisposing on to the base class even if the native
                // delete throws.
                ZDeleteOcp1NetworkSystemInterfaceID();
            }
            finally
            {
                base.Dispose(bDisposing);
            }
        }

        #endregion Internal/Private
    }
}
