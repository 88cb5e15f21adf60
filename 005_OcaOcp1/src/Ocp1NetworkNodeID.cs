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
    /// <para>The Ocp1NetworkNodeID object represents an identifying string, which is designed to include
    /// sufficient specific information to uniquely identify a single, or group of network interconnected OCA devices.
    /// </para>
    /// </summary>
    [Serializable]
    public sealed partial class Ocp1NetworkNodeID : OcaNetworkNodeID
    {
        #region Constructors/Destructors

        /// <summary>
        /// Serialization constructor.
        /// </summary>
        /// <param name="info">Serialization information.</param>
        /// <param name="context">Streaming context.</param>
        unsafe protected Ocp1NetworkNodeID(
            SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        {
            // The native pointer starts as null so that the finally block can tell whether
            // construction succeeded.
            m_native = (global::Ocp1NetworkNodeID*)0;
            global::Ocp1NetworkNodeID* tmp = null;
            OcaString nodeId = (OcaString)info.GetValue("NodeID",
                typeof(OcaString));

            // Raw storage is allocated first and then constructed in place by
            // ZNewOcp1NetworkNodeID.
            tmp = (global::Ocp1NetworkNodeID*)ZNewArray((uint)sizeof(global::Ocp1NetworkNodeID));
            try
            {
                if (null != (void*)tmp)
                {
                    m_native = ZNewOcp1NetworkNodeID(
                        tmp,
                        (global::OcaString*)nodeId.op_Implicit());
                }
                else
                {
                    m_native = (global::Ocp1NetworkNodeID*)0;
                }
            }
            finally
            {
                // On failure m_native is still null and the raw storage is freed here; on success
                // the native object owns it.
                if (null == (void*)m_native)
                {
                    ZDeleteArray((void*)tmp, (uint)sizeof(global::Ocp1NetworkNodeID));
                }
            }

            // Keeps the deserialized string reachable until the native constructor has finished
            // with its pointer.
            GC.KeepAlive(nodeId);
        }

        /// <summary>
        /// Source copy constructor.
        /// </summary>
        /// <param name="source">Source object to initialize from.</param>
        /// <remarks>No exceptions specific to this constructor.</remarks>
        unsafe public Ocp1NetworkNodeID(
            Ocp1NetworkNodeID source)
            : base()
        {
            m_native = (global::Ocp1NetworkNodeID*)0;

            // Checked before allocation so a null source leaks no native storage.
            if (null == source)
            {
                throw new System.ArgumentNullException("source");
            }

            global::Ocp1NetworkNodeID* tmp = null;
            tmp = (global::Ocp1NetworkNodeID*)ZNewArray((uint)sizeof(global::Ocp1NetworkNodeID));
            try
            {
                if (null != (void*)tmp)
                {
                    // Copies from the source's native object instead of sharing the pointer.
                    m_native = ZNewOcp1NetworkNodeID(
                        tmp,
                        source.m_native);
                }
                else
                {
                    m_native = (global::Ocp1NetworkNodeID*)0;
                }
            }
            finally
            {
                if (null == (void*)m_native)
                {
                    ZDeleteArray((void*)tmp, (uint)sizeof(global::Ocp1NetworkNodeID));
                }
            }

            GC.KeepAlive(source);
        }

        /// <summary>
        /// Initialization constructor.
        /// </summary>
        /// <param name="nodeID">Node identifier string</param>
        /// <remarks>No exceptions specific to this constructor</remarks>
        unsafe public Ocp1NetworkNodeID(
            OcaString nodeID)
            : base()
        {
            m_native = (global::Ocp1NetworkNodeID*)0;

            // Checked before allocation so a null argument leaks no native storage.
            if (null == nodeID)
            {
                throw new System.ArgumentNullException("nodeID");
            }

            global::Ocp1NetworkNodeID* tmp = null;
            tmp = (global::Ocp1NetworkNodeID*)ZNewArray((uint)sizeof(global::Ocp1NetworkNodeID));
            try
            {
                if (null != (void*)tmp)
                {
                    m_native = ZNewOcp1NetworkNodeID(
                        tmp,
                        (global::OcaString*)nodeID.op_Implicit());
                }
                else
                {
                    m_native = (global::Ocp1NetworkNodeID*)0;
                }
            }
            finally
            {
                if (null == (void*)m_native)
                {
                    ZDeleteArray((void*)tmp, (uint)sizeof(global::Ocp1NetworkNodeID));
                }
            }

            // Keeps the node ID string alive while its native pointer is in use.
            GC.KeepAlive(nodeID);
        }

        #endregion Constructors/Destructors

        #region Overrides

        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
            bool result = false;
            // Only another Ocp1NetworkNodeID can compare equal.
            Ocp1NetworkNodeID rhs = obj as Ocp1NetworkNodeID;
            result = null != rhs;
            if (result)
            {
                result = this == rhs;
            }

            return result;
        }

        public sealed override int GetHashCode()
        {
            // The hash uses only the node ID string, which is also the only serialized field.
            int result = NodeID.GetHashCode();

            return result;
        }

        #endregion Overrides

        #region Public Methods

        /// <summary>
        /// <para>Serialize the state of an OcaNetworkNodeID instance</para>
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
                // The key "NodeID" must match the one read by the serialization constructor.
                info.AddValue("NodeID", NodeID);
            }
        }

        #endregion Public Methods

        #region Implicit Conversions

        unsafe public static explicit operator Ocp1NetworkNodeID(
            global::Ocp1NetworkNodeID* value)
        {
            return new Ocp1NetworkNodeID(value);
        }

        #endregion Implicit Conversions

        #region Internal Accessors

        /// <summary>
        /// Internal accessor.
        /// </summary>
        /// <returns>Native pointer.</returns>
        /// <remarks>No exceptions specific to this method.</remarks>
        unsafe public global::Ocp1NetworkNodeID* op_Implicit()
        {
            return m_native;
        }

        /// <summary>
        /// Returns true if two OcaNetworkNodeID instances are equal.
        /// <remarks>No exceptions specific to this method.</remarks>
        /// </summary>
        /// <param name="lhs">left hand side operand</param>
        /// <param name="rhs">rhs hand side operand</param>
        [return: MarshalAs(UnmanagedType.U1)]
        unsafe public static bool operator ==(
            Oca.Ocp1.Ocp1NetworkNodeID lhs,
            Oca.Ocp1.Ocp1NetworkNodeID rhs)
        {
            bool result = false;
            // Two nulls are equal; null and non-null are not; otherwise the native comparison
            // decides.
            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                {
                    result = ZEquals((global::OcaNetworkNodeID*)lhs.m_native, (global::OcaNetworkNodeID*)rhs.m_native);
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
        /// Returns true if two OcaNetworkNodeID instances are not equal.
        /// <remarks>No exceptions specific to this method.</remarks>
        /// </summary>
        /// <param name="lhs">left hand side operand</param>
        /// <param name="rhs">rhs hand side operand</param>
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(Ocp1NetworkNodeID lhs, Ocp1NetworkNodeID rhs)
        {
            return !(lhs == rhs);
        }

        #endregion Internal Accessors

        #region Internal/Private Methods

        [HandleProcessCorruptedStateExceptions]
        protected sealed override void Dispose(
            [MarshalAs(UnmanagedType.U1)]bool bDisposing)
        {
            // Native memory is released on both the explicit dispose and the finalizer paths.
            try
            {
                // The base cleanup runs in finally even if the native delete throws.
                ZDeleteOcp1NetworkNodeID();
            }
            finally
            {
                base.Dispose(bDisposing);
            }
        }

        #endregion Internal/Private Methods
    }
}
