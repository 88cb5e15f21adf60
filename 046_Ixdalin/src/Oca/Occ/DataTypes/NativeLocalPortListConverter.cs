/*
 * Turns a native local-port list, given by begin and end pointers, into a read-only collection of
 * managed wrappers, one per 80-byte record.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
namespace Oca.Occ.DataTypes
{
    internal static class NativeLocalPortListConverter
    {
        public static unsafe ReadOnlyCollection<Ixdalin.Omneo.DataTypes.NeighborDiscovery.OmneoNeighborDiscoveryLocalPort> ConvertNativeToManaged(global::NativeLocalPortList* native)
        {
            var list = new List<Ixdalin.Omneo.DataTypes.NeighborDiscovery.OmneoNeighborDiscoveryLocalPort>();
            // The count is the byte distance divided by the record size. For example, ends 240
            // bytes apart give 3 entries at offsets 0, 80 and 160, and equal pointers give an
            // empty collection.
            for (ushort i = 0; i < (ushort)(((byte*)native->m_end - (byte*)native->m_begin) / 80); i++)
            {
                // Each entry wraps a pointer into the native array itself, through the explicit
                // conversion.
                list.Add((Ixdalin.Omneo.DataTypes.NeighborDiscovery.OmneoNeighborDiscoveryLocalPort)(global::Natives.OmneoNeighborDiscoveryLocalPort*)((byte*)native->m_begin + i * 80));
            }
            return new ReadOnlyCollection<Ixdalin.Omneo.DataTypes.NeighborDiscovery.OmneoNeighborDiscoveryLocalPort>(list);
        }
    }
}
