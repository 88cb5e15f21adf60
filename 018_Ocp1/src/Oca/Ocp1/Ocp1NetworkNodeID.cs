using Ocp1Library;
using System.Runtime.Serialization;
using Oca.Occ.DataTypes;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using System;


namespace Oca.Ocp1
{
    /// <summary>
    ///   OCA_CONN_NODEID format and component
    /// </summary>
    [Serializable]
    public sealed partial class Ocp1NetworkNodeID : Oca.Occ.DataTypes.Network.OcaNetworkNodeID
    {
        /// <summary>
        ///   Constructs a NetworkNodeID from serialized data.
        /// </summary>
        /// <param name="info">the SerializationInfo to populate with data.</param>
        /// <param name="context">the source (see StreamingContext) for this serialization.</param>
        protected Ocp1NetworkNodeID(SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        {
            unsafe
            {
                // Reads back the "NodeID" key written by GetObjectData.
                m_native = (global::Ocp1NetworkNodeID*)0;
                global::Ocp1NetworkNodeID* wrappedValue;
            Oca.Occ.DataTypes.OcaString ___NodeID__;
                ___NodeID__ = (Oca.Occ.DataTypes.OcaString)info.GetValue("NodeID",
                    typeof(Oca.Occ.DataTypes.OcaString));;
                    // Raw storage first, then in-place construction; the catch frees the storage
                    // if construction throws.
                    var nativePtr = (global::Ocp1NetworkNodeID *)OcaONetworkNodeID_Constructor(sizeof(
                        global::Ocp1NetworkNodeID));
                try
                {
                    // A null allocation leaves m_native null without raising an error.
                    wrappedValue = (nativePtr == null) ? (global::Ocp1NetworkNodeID *)0 : OcaONetworkNodeID_Constructor_ax2_ocaANetworkNodeID_oclString_AccessOp.Call(
                        nativePtr,
                        (global::OcaString *)___NodeID__.op_Implicit()
                        );
                }
                catch (Exception)
                {
                    // Keeps the storage from leaking when the native constructor throws.
                    OcaONetworkNodeID_Delete(nativePtr);
                    throw;
                }
                m_native = wrappedValue;
                // The node ID string must stay alive while its native pointer is in use during
                // construction.
                System.GC.KeepAlive(___NodeID__);
            }
        }
        /// <summary>
        ///   Constructs a NetworkNodeID using explicitly typed parameters.
        /// </summary>
        /// <param name="nodeID">NodeID</param>
        public Ocp1NetworkNodeID(
            Oca.Occ.DataTypes.OcaString nodeID)
        {
            unsafe
            {
                m_native = (global::Ocp1NetworkNodeID*)0;
                global::Ocp1NetworkNodeID* wrappedValue;
                // Rejects null before any native allocation happens.
                if (null == (object)nodeID)
                {
                    throw new ArgumentNullException("nodeID");
                }
                    var nativePtr = (global::Ocp1NetworkNodeID *)OcaONetworkNodeID_Constructor(sizeof(
                        global::Ocp1NetworkNodeID));
                try
                {
                    wrappedValue = (nativePtr == null) ? (global::Ocp1NetworkNodeID *)0 : OcaONetworkNodeID_Constructor_ax2_ocaANetworkNodeID_oclString_AccessOp.Call(
                        nativePtr,
                        (global::OcaString *)nodeID.op_Implicit()
                        );
                }
                catch (Exception)
                {
                    OcaONetworkNodeID_Delete(nativePtr);
                    throw;
                }
                m_native = wrappedValue;
                // Keeps the argument alive through the native constructor call.
                System.GC.KeepAlive(nodeID);
            }
        }

        /// <summary>
        ///   Equality
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public override bool Equals(object obj)
        {
            // Objects of any other type compare unequal.
            Ocp1NetworkNodeID other = obj as  Ocp1NetworkNodeID;
            if (other == null) return false;
            return this == (Ocp1NetworkNodeID)other;
        }

        /// <summary>
        ///   Gets a hash code for this object.
        /// </summary>
        /// <returns>
        ///   A hash value that can be used to uniquely identify the object.
        /// </returns>
        public override int GetHashCode()
        {
            // Hashes only NodeID, which is consistent with equality as long as the native
            // comparison covers that field.
            return NodeID.GetHashCode();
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
            // The key must stay "NodeID" to match the deserializing constructor.
            info.AddValue("NodeID", this.NodeID);
        }
        /// <summary>
        /// The pointer is still owned by this wrapper; callers must not free it or keep it beyond
        /// this object's lifetime.
        /// </summary>
        public unsafe global::Ocp1NetworkNodeID * op_Implicit()
        {
            return m_native;
        }
        public unsafe static explicit operator Ocp1NetworkNodeID(
            global::Ocp1NetworkNodeID* value)
        {
            return new Ocp1NetworkNodeID(
                value);
        }
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe static bool operator == (
            Ocp1NetworkNodeID lhs,
            Ocp1NetworkNodeID rhs)
        {
            // Two nulls are equal; a null and a non-null are not.
            bool ___result__ = false;
            if (null != (object)lhs)
            {
                if (null != (object)rhs)
                {
                    ___result__ = (bool)OcaONetworkNodeID_op_Equ_ax2_p8T0_Ocp1NetworkNodeID_com_p8T0_Ocp1NetworkNodeIDAccessOp.Call(
                        (global::OcaNetworkNodeID*)lhs.m_native,
                        (global::OcaNetworkNodeID*)rhs.m_native
                        );
                }
            }
            else
            {
                var _equLeftNull = true;
                var _equRightNull = (null == (object)rhs);
                ___result__ = (bool)(_equLeftNull && _equRightNull);
            }
            // Prevents either operand from being finalized during the native comparison.
            System.GC.KeepAlive((object)lhs);
            System.GC.KeepAlive((object)rhs);
            return ___result__;
        }


        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe static bool operator != (
            Ocp1NetworkNodeID lhs,
            Ocp1NetworkNodeID rhs)
        {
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
                    // base.Dispose(false) still runs in the finally block if this release throws.
                    OcaONetworkNodeIDRelease_Wrapper();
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
                    OcaONetworkNodeIDRelease_Wrapper();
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
