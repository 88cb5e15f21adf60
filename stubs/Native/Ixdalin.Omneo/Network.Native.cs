// Stand-in for the native (C++) half of the OMNEO network address (part 036): host and port, behind the native
// OCA network address it extends.
using System;
using System.Runtime.InteropServices;

namespace Natives
{
    [StructLayout(LayoutKind.Sequential)]
    public struct OmneoNetworkAddress
    {
        public global::OcaNetworkAddress m_base;
        public IntPtr m_host;
        public ushort m_port;
    }
}

internal static unsafe partial class Module1
{
    internal static void* @new(ulong size)
    {
        return NativeModule.@new((uint)size);
    }

    internal static void delete(void* p, ulong size)
    {
        NativeModule.delete(p);
    }

    internal static Natives.OmneoNetworkAddress* OmneoNetworkAddressConstruct(Natives.OmneoNetworkAddress* self, global::OcaString* host, ushort port)
    {
        *self = default(Natives.OmneoNetworkAddress);
        self->m_host = NativeModule.CopyString(host);
        self->m_port = port;
        return self;
    }

    internal static Natives.OmneoNetworkAddress* OmneoNetworkAddressConstruct(Natives.OmneoNetworkAddress* self, Natives.OmneoNetworkAddress* source)
    {
        *self = default(Natives.OmneoNetworkAddress);
        self->m_host = Marshal.StringToHGlobalUni(Marshal.PtrToStringUni(source->m_host));
        self->m_port = source->m_port;
        return self;
    }

    internal static void OmneoNetworkAddressDestroy(Natives.OmneoNetworkAddress* self)
    {
        Marshal.FreeHGlobal(self->m_host);
    }

    internal static ushort OmneoNetworkAddressGetPort(Natives.OmneoNetworkAddress* self)
    {
        return self->m_port;
    }

    internal static bool OcaNetworkAddressEquals(global::OcaNetworkAddress* lhs, global::OcaNetworkAddress* rhs)
    {
        Natives.OmneoNetworkAddress* l = (Natives.OmneoNetworkAddress*)lhs, r = (Natives.OmneoNetworkAddress*)rhs;
        return l->m_port == r->m_port && Marshal.PtrToStringUni(l->m_host) == Marshal.PtrToStringUni(r->m_host);
    }
}
