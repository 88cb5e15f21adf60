// Stand-in for the native (C++) types the OMNEO event handlers receive from the native notification code
// (part 036): the notification context blob.
using System;
using System.Runtime.InteropServices;

/// <summary>Native OCA blob: a pointer to its bytes and their count.</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct OcaBlob
{
    public IntPtr m_data;
    public int m_length;
}

internal static unsafe partial class NativeModule
{
    /// <summary>A managed copy of a native blob (an empty blob for none).</summary>
    internal static Oca.Occ.DataTypes.OcaBlob ToManagedBlob(global::OcaBlob* blob)
    {
        byte[] data = new byte[blob == null ? 0 : blob->m_length];
        if (data.Length > 0)
        {
            Marshal.Copy(blob->m_data, data, 0, data.Length);
        }
        return new Oca.Occ.DataTypes.OcaBlob(data);
    }
}

/// <summary>Native list of local ports: begin and end of an array of 80-byte local port records.</summary>
[StructLayout(LayoutKind.Sequential)]
internal unsafe struct NativeLocalPortList
{
    public Natives.OmneoNeighborDiscoveryLocalPort* m_begin;
    public Natives.OmneoNeighborDiscoveryLocalPort* m_end;
}

namespace Natives
{
    /// <summary>Native neighbour information of a neighbours-changed notification.</summary>
    public struct OmneoNeighborsChangedEventData
    {
    }
}

/// <summary>Native list of remote ports: begin and end of an array of 240-byte remote port records.</summary>
[StructLayout(LayoutKind.Sequential)]
internal unsafe struct NativeRemotePortList
{
    public Natives.OmneoNeighborDiscoveryRemotePort* m_begin;
    public Natives.OmneoNeighborDiscoveryRemotePort* m_end;
}

/// <summary>Native list of RSTP port states: first and past-the-end item.</summary>
[StructLayout(LayoutKind.Sequential)]
internal unsafe struct NativeRstpPortStateList
{
    public Natives.OmneoRstpPortStateInformation* m_items;
    public Natives.OmneoRstpPortStateInformation* m_items_end;
}
