// Stand-in for the native (C++) half of Ixdalin.Omneo (parts 036/046): the native OmneoCrc object and the
// values the native agents held (ARNI domain names, the model ids of the OMNEO browser and Docent tool, the
// class id of the serial number agent), which come from stubs/Native/NativeSettings.xml. The native structs
// stand in namespace Natives, so their names do not hide the managed classes of the same name.
using System;
using System.Globalization;
using System.Runtime.InteropServices;
using Stubs.Native;

namespace Natives
{
    /// <summary>Native CRC object.</summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct OmneoCrc
    {
        public uint m_crc;
    }
}

internal static unsafe partial class NativeModule
{
    /// <summary>operator new</summary>
    internal static void* @new(uint size)
    {
        return (void*)Marshal.AllocHGlobal((int)size);
    }

    /// <summary>operator delete</summary>
    internal static void delete(void* p)
    {
        if (p != null)
        {
            Marshal.FreeHGlobal((IntPtr)p);
        }
    }

    internal static Natives.OmneoCrc* ConstructOmneoCrc(Natives.OmneoCrc* self, uint crc)
    {
        self->m_crc = crc;
        return self;
    }

    internal static uint GetOmneoCrcValue(Natives.OmneoCrc* self)
    {
        return self->m_crc;
    }

    internal static bool OmneoCrcEquals(Natives.OmneoCrc* lhs, Natives.OmneoCrc* rhs)
    {
        return lhs->m_crc == rhs->m_crc;
    }

    internal static uint OmneoBrowserModelId()
    {
        return uint.Parse(NativeSettings.Get("Omneo.OmneoBrowserModelId"), CultureInfo.InvariantCulture);
    }

    internal static uint DocentToolModelId()
    {
        return uint.Parse(NativeSettings.Get("Omneo.DocentToolModelId"), CultureInfo.InvariantCulture);
    }

    internal static string ArniDomainPostfix()
    {
        return NativeSettings.Get("Omneo.ArniDomainPostfix");
    }

    internal static string ArniERegistrationDomain()
    {
        return NativeSettings.Get("Omneo.ArniERegistrationDomain");
    }

    internal static string OmneoDomainServiceType()
    {
        return NativeSettings.Get("Omneo.OmneoDomainServiceType");
    }

    internal static string SerialNumberAgentClassID()
    {
        return NativeSettings.Get("Omneo.SerialNumberAgentClassID");
    }
}
