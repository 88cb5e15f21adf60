/*
 * Turns a native remote-port list, given by begin and end pointers, into a read-only collection of
 * managed wrappers, one per 240-byte record.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
namespace Oca.Occ.DataTypes
{
    internal static class NativeRemotePortListConverter
    {
        public static unsafe ReadOnlyCollection<Ixdalin.Omneo.DataTypes.NeighborDiscovery.OmneoNeighborDiscoveryRemotePort> ConvertNativeToManaged(global::NativeRemotePortList* native)
        {
            var list = new List<Ixdalin.Omneo.DataTypes.NeighborDiscovery.OmneoNeighborDiscoveryRemotePort>();
            // The count is the byte distance divided by 240. For example, ends 480 bytes apart
            // give 2 entries at offsets 0 and 240, and equal pointers give an empty collection.
            for (ushort i = 0; i < (ushort)(((byte*)native->m_end - (byte*)native->m_begin) / 240); i++)
            {
                // Each wrapper is built from a pointer into the native array, through the explicit
                // conversion.
                list.Add((Ixdalin.Omneo.DataTypes.NeighborDiscovery.OmneoNeighborDiscoveryRemotePort)(global::Natives.OmneoNeighborDiscoveryRemotePort*)((byte*)native->m_begin + i * 240));
            }
            return new ReadOnlyCollection<Ixdalin.Omneo.DataTypes.NeighborDiscovery.OmneoNeighborDiscoveryRemotePort>(list);
        }
    }
}
