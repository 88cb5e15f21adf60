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
    /// <para>An OCP.1 network address contains the network transport information to discover
    /// and communicate with OCP.1 compliant stations.The information includes the destination
    /// hostname or IP address and the destination IP Port.
    /// </para>
    /// </summary>
    [Serializable]
    public sealed partial class Ocp1NetworkAddress : OcaNetworkAddress
    {
        #region Constructors/Destructors

        /// <summary>
        /// Serialization constructor.
        /// </summary>
        /// <param name="info">Serialization information.</param>
        /// <param name="context">Streaming context.</param>
        unsafe protected Ocp1NetworkAddress(
            SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        {
            // The native pointer starts as null so that the finally block below can tell whether
            // construction succeeded.
            m_native = (global::Ocp1NetworkAddress*)0;
            global::Ocp1NetworkAddress* tmp = null;
            OcaString destinationHostOrIPAddress = (OcaString)info.GetValue("DestHostOrIP",
                typeof(OcaString));
            OcaUint16 port = (OcaUint16)info.GetValue("Port",
                typeof(OcaUint16));

            // The native object is built in two steps: raw storage is allocated here, then
            // constructed in place by ZNewOcp1NetworkAddress.
            tmp = (global::Ocp1NetworkAddress*)ZNewArray((uint)sizeof(global::Ocp1NetworkAddress));
            try
            {
                // A null allocation leaves m_native null, and the finally block then releases
                // nothing of use but keeps the path uniform.
                if (null != (void*)tmp)
                {
                    m_native = ZNewOcp1NetworkAddress(
                        tmp,
                        (global::OcaString*)destinationHostOrIPAddress.op_Implicit(),
                        (ushort)port);
                }
                else
                {
                    m_native = (global::Ocp1NetworkAddress*)0;
                }
            }
            finally
            {
                // If construction threw or storage was missing, m_native is still null and the raw
                // storage is freed here; on success the native object owns it and Dispose releases
                // it.
                if (null == (void*)m_native)
                {
                    ZDeleteArray((void*)tmp, (uint)sizeof(global::Ocp1NetworkAddress));
                }
            }

            // Keeps the deserialized host string reachable until the native constructor has
            // finished reading through its native pointer.
            GC.KeepAlive(destinationHostOrIPAddress);
        }

        /// <summary>
        /// Source copy constructor.
        /// </summary>
        /// <param name="source">Source object to initialize from.</param>
        /// <remarks>No exceptions specific to this constructor.</remarks>
        unsafe public Ocp1NetworkAddress(
            Ocp1NetworkAddress source)
            : base()
        {
            m_native = (global::Ocp1NetworkAddress*)0;

            // The null check runs before any allocation, so a null source throws without leaving
            // native storage behind.
            if (null == source)
            {
                throw new System.ArgumentNullException("source");
            }

            global::Ocp1NetworkAddress* tmp = null;
            tmp = (global::Ocp1NetworkAddress*)ZNewArray((uint)sizeof(global::Ocp1NetworkAddress));
            try
            {
                if (null != (void*)tmp)
                {
                    // The native object is copied from the source's native object, not shared with
                    // it.
                    m_native = ZNewOcp1NetworkAddress(
                        tmp,
                        source.m_native);
                }
                else
                {
                    m_native = (global::Ocp1NetworkAddress*)0;
                }
            }
            finally
            {
                if (null == (void*)m_native)
                {
                    ZDeleteArray((void*)tmp, (uint)sizeof(global::Ocp1NetworkAddress));
                }
            }

            // Keeps the source alive until its native pointer is no longer in use by the copy.
            GC.KeepAlive(source);
        }

        /// <summary>
        /// Initialization constructor.
        /// </summary>
        /// <param name="destHostOrIPAddress">Destination host name or IP address</param>
        /// <param name="port">IP port of destination station</param>
        /// <remarks>No exceptions specific to this constructor</remarks>
        unsafe public Ocp1NetworkAddress(
            OcaString destHostOrIPAddress,
            OcaUint16 port)
            : base()
        {
            m_native = (global::Ocp1NetworkAddress*)0;

            if (null == destHostOrIPAddress)
            {
                throw new System.ArgumentNullException("destHostOrIPAddress");
            }

            global::Ocp1NetworkAddress* tmp = null;
            tmp = (global::Ocp1NetworkAddress*)ZNewArray((uint)sizeof(global::Ocp1NetworkAddress));
            try
            {
                if (null != (void*)tmp)
                {
                    m_native = ZNewOcp1NetworkAddress(tmp,
                        (global::OcaString*)destHostOrIPAddress.op_Implicit(),
                        (ushort)port);
                }
                else
                {
                    m_native = (global::Ocp1NetworkAddress*)0;
                }
            }
            finally
            {
                if (null == (void*)m_native)
                {
                    ZDeleteArray((void*)tmp, (uint)sizeof(global::Ocp1NetworkAddress));
                }
            }

            // Keeps the managed host string alive while its native pointer is passed to the
            // constructor.
            GC.KeepAlive(destHostOrIPAddress);
        }

        #endregion Constructors/Destructors

        #region Public Data Members

        /// <summary>
        /// The UDP/TCP/IP port number for which the destination OCP.1 network station will connect to.
        ///
        /// </summary>
        /// <remarks>The user of an OcaNetworkAddress will initialize this member at construction</remarks>
        unsafe public OcaUint16 Port
        {
            get
            {
                // GC.KeepAlive follows the native read so the finalizer cannot free m_native while
                // the getter is still using it.
                OcaUint16 result = (OcaUint16)ZGetPortNoConst(m_native);
                GC.KeepAlive(this);
                return result;
            }
        }

        #endregion Public Data Members

        #region Overrides

        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
            bool result = false;
            // Only another Ocp1NetworkAddress can compare equal; any other type, or null, yields
            // false.
            Ocp1NetworkAddress rhs = obj as Ocp1NetworkAddress;
            result = null != rhs;
            if (result)
            {
                // Defers to the == operator, which compares the native values.
                result = this == rhs;
            }

            return result;
        }

        public sealed override int GetHashCode()
        {
            OcaUint16 port = Port;

            // Combines the same two fields that are serialized, so equal addresses give equal
            // hashes as long as the native equality compares host and port.
            int result = DestinationHostOrIPAddress.GetHashCode() ^
                port.GetHashCode();

            return result;
        }

        #endregion Overrides

        #region Public Methods

        /// <summary>
        /// <para>Serialize the state of an OcaNetworkAddress instance</para>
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
            base.GetObjectData(info, context);
            if (null != info)
            {
                // The keys "DestHostOrIP" and "Port" must match those read by the serialization
                // constructor.
                info.AddValue("DestHostOrIP", DestinationHostOrIPAddress);
                OcaUint16 port = Port;
                info.AddValue("Port", (object)port);
            }
        }

        #endregion Public Methods

        #region Implicit Conversions

        unsafe public static explicit operator Ocp1NetworkAddress(
            global::Ocp1NetworkAddress* value)
        {
            return new Ocp1NetworkAddress(value);
        }

        #endregion Implicit Conversions

        #region Internal Accessors

        /// <summary>
        /// Internal accessor.
        /// </summary>
        /// <returns>Native pointer.</returns>
        /// <remarks>No exceptions specific to this method.</remarks>
        unsafe public global::Ocp1NetworkAddress* op_Implicit()
        {
            return m_native;
        }

        /// <summary>
        /// Returns true if two OcaNetworkAddress instances are equal.
        /// <remarks>No exceptions specific to this method.</remarks>
        /// </summary>
        /// <param name="lhs">left hand side operand</param>
        /// <param name="rhs">rhs hand side operand</param>
        [return: MarshalAs(UnmanagedType.U1)]
        unsafe public static bool operator ==(
            Oca.Ocp1.Ocp1NetworkAddress lhs,
            Oca.Ocp1.Ocp1NetworkAddress rhs)
        {
            bool result = false;
            // Two nulls are equal; null and non-null are not; otherwise the native comparison
            // decides.
            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                {
                    // Both pointers are cast to the base native type so the shared native equality
                    // is used.
                    result = ZEquals((global::OcaNetworkAddress*)lhs.m_native, (global::OcaNetworkAddress*)rhs.m_native);
                }
            }
            else
            {
                result = (null == (object)rhs);
            }

            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);

            return result;
        }

        /// <summary>
        /// Returns true if two OcaNetworkAddress instances are not equal.
        /// <remarks>No exceptions specific to this method.</remarks>
        /// </summary>
        /// <param name="lhs">left hand side operand</param>
        /// <param name="rhs">rhs hand side operand</param>
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(
            Ocp1NetworkAddress lhs,
            Ocp1NetworkAddress rhs)
        {
            return !(lhs == rhs);
        }

        #endregion Internal Accessors

        #region Internal/Private Methods

        [HandleProcessCorruptedStateExceptions]
        protected sealed override void Dispose(
            [MarshalAs(UnmanagedType.U1)]bool bDisposing)
        {
            // Native memory is released on both the finalizer path and an explicit dispose.
            if (!bDisposing)
            {
                try
                {
                    // The base cleanup runs in finally so it still happens if the native delete
                    // throws.
                    ZDeleteOcp1NetworkAddress();
                }
                finally
                {
                    base.Dispose(false);
                }
            }
            else
            {
                try
                {
                    ZDeleteOcp1NetworkAddress();
                }
                finally
                {
                    base.Dispose(true);
                }
            }
        }

        #endregion Internal/Private Methods
    }
}
