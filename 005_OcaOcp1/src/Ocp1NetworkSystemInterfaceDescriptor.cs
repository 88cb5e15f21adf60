/*
 * Wraps a native network system interface descriptor that reports the runtime state of one network
 * interface. Scalar values such as interface index, link state and adapter speed are read straight
 * from the native object, and each read keeps the instance alive across the native call. Equality
 * is decided by the native ZEquals, and hashing XORs the property hashes with an order-sensitive
 * element hash for the DNS server list. GetObjectData writes each value under a named key, and the
 * serialization constructor reads the same keys back into managed fields without building a native
 * object. Dispose deletes the native object and then runs the base class disposal.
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
    using System.Collections.ObjectModel;

    /// <summary>
    /// A IOcaNetworkSystemInterfaceDescriptor describes the runtime state of a IOcaNetworkSystemInterface of an OCA managed network.
    /// The contents of the IOcaNetworkSystemInterfaceDescriptor reflect state of the NIC which is attached to the network interface.
    /// </summary>
    [Serializable]
    public sealed partial class Ocp1NetworkSystemInterfaceDescriptor : OcaNetworkSystemInterfaceDescriptor, IDeserializationCallback
    {
        #region Constructors/Destructors

        /// <summary>
        /// Serialization constructor.
        /// </summary>
        /// <param name="info">Serialization information.</param>
        /// <param name="context">Streaming context.</param>
        unsafe protected Ocp1NetworkSystemInterfaceDescriptor(
            SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        {
            // m_native starts null and no native descriptor is built in this constructor; the
            // deserialized values land only in the managed fields below.
            m_native = (global::Ocp1NetworkSystemInterfaceDescriptor*)0;

            // Every field is reset to an empty default first. If a later GetValue throws a
            // SerializationException for a missing key, or a cast throws for a value of the wrong
            // type, the fields not yet read keep these defaults.
            m_hostname = null;
            m_interfaceIndex = (OcaUint32)0u;
            m_subnetMaskLength = (OcaUint8)(byte)0;
            m_defaultGateway = null;
            m_dnsServers = null;
            m_dnsDomainName = (OcaString)null;
            m_linkUp = (OcaBoolean)false;
            m_adapterSpeed = (OcaUint64)0ul;
            m_parametersType = Ocp1IPParametersType.Unknown;
            m_macAddress = null;
            m_linkType = 0;
            m_networkAddress = null;

            // Each key read here matches a key written by GetObjectData, so renaming one side
            // without the other makes deserialization fail at that GetValue call.
            m_hostname = (OcaString)info.GetValue("Hostname",
                                    typeof(OcaString));

            m_interfaceIndex = (OcaUint32)info.GetValue("InterfaceIndex",
                    typeof(OcaUint32));

            m_subnetMaskLength = (OcaUint8)info.GetValue("SubnetMaskLength",
                    typeof(OcaUint8));

            m_defaultGateway = (OcaString)info.GetValue("DefaultGateway",
                    typeof(OcaString));

            // DnsServers is restored as a ReadOnlyCollection of OcaString, so the serialized value
            // must carry that exact collection type for the cast to succeed.
            m_dnsServers = (ReadOnlyCollection<OcaString>)info.GetValue("DnsServers",
                    typeof(ReadOnlyCollection<OcaString>));

            m_dnsDomainName = (OcaString)info.GetValue("DnsDomainName",
                    typeof(OcaString));

            m_linkUp = (OcaBoolean)info.GetValue("LinkUp",
                    typeof(OcaBoolean));

            m_adapterSpeed = (OcaUint64)info.GetValue("AdapterSpeed",
                    typeof(OcaUint64));

            m_parametersType = (Ocp1IPParametersType)info.GetValue("ParametersType",
                    typeof(Ocp1IPParametersType));

            m_macAddress = (OcaBlobFixedLen)info.GetValue("MacAddress",
                    typeof(OcaBlobFixedLen));

            m_linkType = (OcaNetworkLinkType)info.GetValue("LinkType",
                    typeof(OcaNetworkLinkType));

            m_networkAddress = (Ocp1NetworkAddress)info.GetValue("NetworkAddress",
                    typeof(Ocp1NetworkAddress));
        }

        #endregion Constructors/Destructors

        #region Public Data Members

        /// <summary>
        /// Each scalar property below reads its value from the native descriptor through a matching
        /// ZGet call and then calls GC.KeepAlive(this). That call keeps the finalizer from
        /// releasing the native memory while the native getter is still reading it.
        /// </summary>
        unsafe public OcaUint32 InterfaceIndex
        {
            get
            {
                OcaUint32 result = (OcaUint32)ZGetInterfaceIndexNoConst(m_native);
                GC.KeepAlive(this);
                return result;
            }
        }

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

        unsafe public Ocp1IPParametersType ParametersType
        {
            get
            {
                Ocp1IPParametersType result = (Ocp1IPParametersType)ZGetParametersTypeNoConst(
                    m_native);
                GC.KeepAlive(this);
                return result;
            }
        }

        /// <summary>
        /// The native value is cast to the managed enum, and a native value with no matching enum
        /// member still converts, because C# enum casts do not validate.
        /// </summary>
        unsafe public OcaNetworkLinkType LinkType
        {
            get
            {
                OcaNetworkLinkType result = (OcaNetworkLinkType)ZGetLinkTypeNoConst(m_native);
                GC.KeepAlive(this);
                return result;
            }
        }

        #endregion Public Data Members

        #region Overrides

        /// <summary>
        /// Any object that is null or not an Ocp1NetworkSystemInterfaceDescriptor returns false;
        /// otherwise the result comes from operator ==, which compares the two native descriptors.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
            bool result = false;
            Ocp1NetworkSystemInterfaceDescriptor rhs = obj as Ocp1NetworkSystemInterfaceDescriptor;
            result = null != rhs;
            if (result)
            {
                result = this == rhs;
            }

            return result;
        }

        /// <summary>
        /// The hash XORs the hash of each property, so the order of terms does not matter and two
        /// terms with the same hash cancel to zero. Any property that returns null makes this throw
        /// a NullReferenceException.
        /// </summary>
        public sealed override int GetHashCode()
        {
            // The value-typed properties are read once into locals, each read crossing into native
            // code, before their hashes are combined.
            OcaUint32 interfaceIndex = InterfaceIndex;
            OcaUint8 subnetMaskLength = SubnetMaskLength;
            OcaBoolean linkUp = LinkUp;
            OcaUint64 adapterSpeed = AdapterSpeed;

            // DnsServers contributes a hash of its elements, so equal lists held in different
            // collection objects hash alike.
            int result = interfaceIndex.GetHashCode()
                ^ subnetMaskLength.GetHashCode()
                ^ linkUp.GetHashCode()
                ^ adapterSpeed.GetHashCode()
                ^ MacAddress.GetHashCode()
                ^ NetworkAddress.GetHashCode()

                ^ ((Ocp1IPParametersType)ParametersType).GetHashCode()
                ^ ((OcaNetworkLinkType)LinkType).GetHashCode()
                ^ Hostname.GetHashCode()
                ^ DefaultGateway.GetHashCode()
                ^ ZDnsServersHash(DnsServers)
                ^ DnsDomainName.GetHashCode();

            return result;
        }

        /// <summary>
        /// Folds the element hashes in order as hash * 31 + element hash, wrapping on overflow
        /// through unchecked. For two elements hashing to 2 and 5 it gives (0*31+2)*31+5 = 67, and
        /// reversing them gives 5*31+2 = 157, so element order changes the result. An empty
        /// sequence yields 0, while a null sequence or a null element throws a
        /// NullReferenceException.
        /// </summary>
        private static int ZDnsServersHash(System.Collections.IEnumerable servers)
        {
            int hash = 0;
            foreach (object server in servers)
            {
                hash = unchecked(hash * 31 + server.GetHashCode());
            }

            return hash;
        }

        #endregion Overrides

        #region Public Methods

        /// <summary>
        /// <para>Serialize the state of an OcaNetworkSystemInterfaceDescriptor instance</para>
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
            // The base class writes its own values first and receives info even when it is null;
            // the null check only guards the keys added here.
            base.GetObjectData(info, context);
            if (null != info)
            {
                info.AddValue("Hostname", Hostname);

                // These keys and value types are what the serialization constructor reads back, so
                // any key added or renamed here needs the same change there.
                OcaUint32 interfaceIndex = InterfaceIndex;
                info.AddValue("InterfaceIndex", interfaceIndex);

                OcaUint8 subnetMaskLength = SubnetMaskLength;
                info.AddValue("SubnetMaskLength", subnetMaskLength);
                info.AddValue("DefaultGateway", DefaultGateway);
                info.AddValue("DnsServers", DnsServers);
                info.AddValue("DnsDomainName", DnsDomainName);
                OcaBoolean linkUp = LinkUp;
                info.AddValue("LinkUp", linkUp);
                OcaUint64 adapterSpeed = AdapterSpeed;
                info.AddValue("AdapterSpeed", adapterSpeed);
                info.AddValue("ParametersType", ParametersType);
                info.AddValue("MacAddress", MacAddress);
                info.AddValue("LinkType", LinkType);
                info.AddValue("NetworkAddress", NetworkAddress);
            }
        }

        #endregion Public Methods

        #region Implicit Conversions

        /// <summary>
        /// Wraps a native descriptor pointer in a new managed instance through the pointer-taking
        /// constructor.
        /// </summary>
        unsafe public static explicit operator Ocp1NetworkSystemInterfaceDescriptor(
            global::Ocp1NetworkSystemInterfaceDescriptor* value)
        {
            return new Ocp1NetworkSystemInterfaceDescriptor(value);
        }

        #endregion Implicit Conversions

        #region Internal Accessors

        /// <summary>
        /// Internal accessor.
        /// </summary>
        /// <returns>Native pointer.</returns>
        /// <remarks>No exceptions specific to this method.</remarks>
        unsafe public global::Ocp1NetworkSystemInterfaceDescriptor* op_Implicit()
        {
            // Returns the wrapped pointer without any GC.KeepAlive, so a caller that uses it must
            // keep this instance alive for as long as it does.
            return m_native;
        }

        /// <summary>
        /// Returns true if two OcaNetworkSystemInterfaceDescriptor instances are equal.
        /// <remarks>No exceptions specific to this method.</remarks>
        /// </summary>
        /// <param name="lhs">left hand side operand</param>
        /// <param name="rhs">rhs hand side operand</param>
        [return: MarshalAs(UnmanagedType.U1)]
        unsafe public static bool operator ==(
            Oca.Ocp1.Ocp1NetworkSystemInterfaceDescriptor lhs,
            Oca.Ocp1.Ocp1NetworkSystemInterfaceDescriptor rhs)
        {
            // Two null references compare equal and one null reference compares unequal. Only when
            // both are present is the comparison handed to ZEquals on the native objects, cast to
            // the base native descriptor type.
            bool result = false;
            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                {
                    result = ZEquals((global::OcaNetworkSystemInterfaceDescriptor*)lhs.m_native, (global::OcaNetworkSystemInterfaceDescriptor*)rhs.m_native);
                }
            }
            else
            {
                result = (null == (object)rhs);
            }

            // Both operands are kept alive until ZEquals has returned, so neither finalizer can
            // free the native memory being read.
            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);

            return result;
        }

        /// <summary>
        /// Returns true if two OcaNetworkSystemInterfaceDescriptor instances are not equal.
        /// <remarks>No exceptions specific to this method.</remarks>
        /// </summary>
        /// <param name="lhs">left hand side operand</param>
        /// <param name="rhs">rhs hand side operand</param>
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(Ocp1NetworkSystemInterfaceDescriptor lhs, Ocp1NetworkSystemInterfaceDescriptor rhs)
        {
            // Defined as the exact negation of operator ==, so the two operators can never
            // disagree.
            return !(lhs == rhs);
        }

        #endregion Internal Accessors

        #region Internal/Private

        /// <summary>
        /// The finally block passes bDisposing on to the base class even when the native delete
        /// throws, so base cleanup is never skipped.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected sealed override void Dispose(
            [MarshalAs(UnmanagedType.U1)]bool bDisposing)
        {
            // Native memory is released on both the explicit dispose and the finalizer paths.
            try
            {
                ZDeleteOcp1NetworkSystemInterfaceDescriptor();
            }
            finally
            {
                base.Dispose(bDisposing);
            }
        }

        #endregion Internal/Private
    }
}
