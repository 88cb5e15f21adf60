// Stand-in for the native (C++) half of the OMNEO host interface Windows factory (part 030): the native factory
// object, its construction and release, the platform event routing and the AES key generator. This stand-in
// host raises no platform events, so the platform event-ID lists are empty and nothing is routed to the
// Handle*Event natives. The connected-controller count is kept for the process.
using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

/// <summary>Native Windows factory: the native base factory, then the neighbour-discovery flag at offset 4.</summary>
[StructLayout(LayoutKind.Explicit, Size = 8)]
internal struct OmneoHostInterfaceWindowsFactory
{
    [FieldOffset(0)] public OmneoHostInterfaceFactory m_base;
    [FieldOffset(4)] public bool m_neighborDiscoveryEnabled;
}

namespace OcfHostInterfaceEventHelper
{
    /// <summary>Native OCF host event handler that the helper records point at.</summary>
    public interface IEventHandler
    {
    }
}

internal static unsafe class Module1
{
    private static ushort s_numberOfConnectedControllers;

    /// <summary>operator new</summary>
    internal static void* @new(uint size)
    {
        void* p = (void*)Marshal.AllocHGlobal((int)size);
        for (uint i = 0; i < size; i++)
        {
            ((byte*)p)[i] = 0;
        }
        return p;
    }

    /// <summary>operator delete</summary>
    internal static void delete(void* p)
    {
        Marshal.FreeHGlobal((IntPtr)p);
    }

    /// <summary>Native constructor: neighbour discovery starts disabled.</summary>
    internal static OmneoHostInterfaceWindowsFactory* ConstructWindowsFactory(OmneoHostInterfaceWindowsFactory* self)
    {
        self->m_base = default(OmneoHostInterfaceFactory);
        self->m_neighborDiscoveryEnabled = false;
        return self;
    }

    internal static int[] ArniPlatformEventIDs() { return new int[0]; }

    internal static int[] BridgePlatformEventIDs() { return new int[0]; }

    internal static int[] DanteNodePlatformEventIDs() { return new int[0]; }

    internal static int[] NeighborDiscoveryPlatformEventIDs() { return new int[0]; }

    internal static void HandleArniEvent(OmneoArniHelper.IOmneoArniNotificationEventHandler* handler, int eventID, byte* eventData) { }

    internal static void HandleBridgeEvent(OmneoBridgeHelper.IOmneoBridgeNotificationEventHandler* handler, int eventID, byte* eventData) { }

    internal static void HandleOmneoDanteNodeEvent(OmneoDanteNodeHelper.IDanteNodeChangedEventHandler* handler, int eventID, byte* eventData) { }

    internal static void HandleNeighborDiscoveryEvent(OmneoNeighborDiscoveryHelper.IOmneoNeighborDiscoveryNotificationEventHandler* handler, int eventID, byte* eventData) { }

    /// <summary>Fills key with keySize random bytes.</summary>
    internal static bool GenerateAesKey(byte keySize, byte* key)
    {
        byte[] random = new byte[keySize];
        using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
        {
            rng.GetBytes(random);
        }
        Marshal.Copy(random, 0, (IntPtr)key, keySize);
        return true;
    }

    internal static ushort RetrieveNumberOfConnectedControllers()
    {
        return s_numberOfConnectedControllers;
    }

    internal static void StoreNumberOfConnectedControllers(ushort value)
    {
        s_numberOfConnectedControllers = value;
    }
}

/// <summary>Native neighbour-discovery interface that the refresh callbacks of the helper records take.</summary>
[StructLayout(LayoutKind.Sequential)]
public struct IOmneoNeighborDiscovery
{
    public IntPtr m_vtable;
}

namespace std
{
    /// <summary>Native shared pointer to the AES67 address of a bridge resource (8 bytes).</summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct lb
    {
        public IntPtr m_ptr;
    }
}
