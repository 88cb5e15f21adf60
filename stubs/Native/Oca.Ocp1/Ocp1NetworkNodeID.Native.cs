// Stand-in for the native half of Oca.Ocp1.Ocp1NetworkNodeID (the node id of an OCP.1 device: a string).
namespace Oca.Ocp1
{
    using Oca.Occ.DataTypes;
    using Stubs.Native.Ocp1;

    public sealed unsafe partial class Ocp1NetworkNodeID
    {
        private global::Ocp1NetworkNodeID* m_native;

        private Ocp1NetworkNodeID(global::Ocp1NetworkNodeID* value) : base()
        {
            m_native = (global::Ocp1NetworkNodeID*)ZNewArray((uint)sizeof(global::Ocp1NetworkNodeID));
            ZNewOcp1NetworkNodeID(m_native, value);
        }

        ~Ocp1NetworkNodeID() { Dispose(false); }

        /// <summary>The node id.</summary>
        public OcaString NodeID => Natives.State<NodeState>(m_native)?.NodeID ?? new OcaString();

        private static void* ZNewArray(uint size) { return Natives.NewArray(size); }

        private static void ZDeleteArray(void* p, uint size) { Natives.DeleteArray(p, size); }

        private static global::Ocp1NetworkNodeID* ZNewOcp1NetworkNodeID(global::Ocp1NetworkNodeID* p, global::OcaString* nodeID)
        {
            return Natives.Attach(p, new NodeState { NodeID = OcaString.FromNative((System.IntPtr)nodeID) ?? new OcaString() });
        }

        private static global::Ocp1NetworkNodeID* ZNewOcp1NetworkNodeID(global::Ocp1NetworkNodeID* p, global::Ocp1NetworkNodeID* source)
        {
            return Natives.Attach(p, new NodeState { NodeID = Natives.State<NodeState>(source)?.NodeID ?? new OcaString() });
        }

        private void ZDeleteOcp1NetworkNodeID()
        {
            Natives.Delete(m_native);
            m_native = null;
        }

        private static bool ZEquals(global::OcaNetworkNodeID* a, global::OcaNetworkNodeID* b)
        {
            NodeState x = Natives.State<NodeState>(a), y = Natives.State<NodeState>(b);
            return x != null && y != null && x.NodeID == y.NodeID;
        }
    }
}
