// Stand-in for the native (C++) half of the OMNEO host interface (part 020): the native host object, the
// service browsers it hands out, the factory-default PSK and its identity, the connected-controller count and
// the AES key generator. The PSK identity, key and the Dante-when-secure flag come from
// stubs/Native/NativeSettings.xml. Browsing itself is done by the Ocp1ServiceBrowser base (stubs/Oca).
using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using Stubs.Native;

/// <summary>Native platform factory (base of the platform factories).</summary>
[StructLayout(LayoutKind.Sequential)]
public struct OmneoHostInterfaceFactory
{
    public int m_reserved;
}

/// <summary>Native OCP.1 service browser handed out by the host.</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct IOcp1ServiceBrowser
{
    public IntPtr m_host;
}

/// <summary>Native OMNEO host.</summary>
[StructLayout(LayoutKind.Sequential)]
internal unsafe struct OmneoHostInterfaceNative
{
    public OmneoHostInterfaceFactory* m_factory;
    public int m_arg1;
    public int m_arg2;
    public ushort m_numberOfConnectedControllers;
    public int m_browsers;
    public int m_polls;
}

/// <summary>Native std::string: a pointer to UTF-16 characters and their count.</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct StdString
{
    public IntPtr m_chars;
    public int m_length;
}

internal static unsafe class Module1
{
    private static readonly object s_lock = new object();
    private static OmneoHostInterfaceNative* s_host;
    private static StdString* s_pskIdentity;
    private static byte* s_psk;
    private static ushort s_pskSize;

    /// <summary>Omneo_Host_Interface_GetInstance: the native host, created on first use.</summary>
    internal static OmneoHostInterfaceNative* Omneo_Host_Interface_GetInstance()
    {
        lock (s_lock)
        {
            if (s_host == null)
            {
                s_host = (OmneoHostInterfaceNative*)Marshal.AllocHGlobal(sizeof(OmneoHostInterfaceNative));
                *s_host = default(OmneoHostInterfaceNative);
            }
            return s_host;
        }
    }

    /// <summary>Omneo_Host_Interface_Destroy: releases the native host.</summary>
    internal static void Omneo_Host_Interface_Destroy()
    {
        lock (s_lock)
        {
            if (s_host != null)
            {
                Marshal.FreeHGlobal((IntPtr)s_host);
                s_host = null;
            }
        }
    }

    internal static void Omneo_Host_Interface_Initialize(OmneoHostInterfaceFactory* factory, int arg1, int arg2)
    {
        OmneoHostInterfaceNative* host = Omneo_Host_Interface_GetInstance();
        host->m_factory = factory;
        host->m_arg1 = arg1;
        host->m_arg2 = arg2;
    }

    internal static void Omneo_Host_Interface_Terminate(OmneoHostInterfaceNative* host)
    {
        host->m_factory = null;
    }

    /// <summary>RunOne: one pass of the host's event loop.</summary>
    internal static void RunOne(OmneoHostInterfaceNative* host)
    {
        host->m_polls++;
    }

    /// <summary>Hands out a service browser of the host.</summary>
    internal static IOcp1ServiceBrowser* RetrieveServiceBrowser(OmneoHostInterfaceNative* host)
    {
        IOcp1ServiceBrowser* browser = (IOcp1ServiceBrowser*)Marshal.AllocHGlobal(sizeof(IOcp1ServiceBrowser));
        browser->m_host = (IntPtr)host;
        host->m_browsers++;
        return browser;
    }

    /// <summary>Takes a service browser back.</summary>
    internal static void ReleaseServiceBrowser(OmneoHostInterfaceNative* host, IOcp1ServiceBrowser* browser)
    {
        if (browser != null)
        {
            host->m_browsers--;
            Marshal.FreeHGlobal((IntPtr)browser);
        }
    }

    /// <summary>Omneo_Host_Interface_DefaultPskIdentity</summary>
    internal static StdString* Omneo_Host_Interface_DefaultPskIdentity()
    {
        lock (s_lock)
        {
            if (s_pskIdentity == null)
            {
                string identity = NativeSettings.Get("Omneo.DefaultPskIdentity");
                s_pskIdentity = (StdString*)Marshal.AllocHGlobal(sizeof(StdString));
                s_pskIdentity->m_chars = Marshal.StringToHGlobalUni(identity);
                s_pskIdentity->m_length = identity.Length;
            }
            return s_pskIdentity;
        }
    }

    /// <summary>Omneo_Host_Interface_DefaultPskKeySize</summary>
    internal static ushort Omneo_Host_Interface_DefaultPskKeySize()
    {
        LoadPsk();
        return s_pskSize;
    }

    /// <summary>Omneo_Host_Interface_DefaultPskKey</summary>
    internal static byte* Omneo_Host_Interface_DefaultPskKey()
    {
        LoadPsk();
        return s_psk;
    }

    private static void LoadPsk()
    {
        lock (s_lock)
        {
            if (s_psk == null)
            {
                byte[] key = NativeSettings.GetBytes("Omneo.FactoryDefaultPsk");
                s_psk = (byte*)Marshal.AllocHGlobal(Math.Max(1, key.Length));
                Marshal.Copy(key, 0, (IntPtr)s_psk, key.Length);
                s_pskSize = (ushort)key.Length;
            }
        }
    }

    /// <summary>Omneo_Host_Interface_DanteEnabledWhenSecure</summary>
    internal static bool Omneo_Host_Interface_DanteEnabledWhenSecure()
    {
        return bool.Parse(NativeSettings.Get("Omneo.DanteEnabledWhenSecure"));
    }

    /// <summary>Omneo_Host_Interface_get_NumberOfConnectedControllers</summary>
    internal static ushort Omneo_Host_Interface_get_NumberOfConnectedControllers()
    {
        return Omneo_Host_Interface_GetInstance()->m_numberOfConnectedControllers;
    }

    /// <summary>Omneo_Host_Interface_set_NumberOfConnectedControllers</summary>
    internal static void Omneo_Host_Interface_set_NumberOfConnectedControllers(ushort value)
    {
        Omneo_Host_Interface_GetInstance()->m_numberOfConnectedControllers = value;
    }

    /// <summary>Generates an AES key of keySize bytes into key.</summary>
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

    /// <summary>operator new[]</summary>
    internal static void* NewArray(uint size)
    {
        return (void*)Marshal.AllocHGlobal((int)Math.Max(1u, size));
    }

    /// <summary>operator delete[]</summary>
    internal static void DeleteArray(void* p)
    {
        Marshal.FreeHGlobal((IntPtr)p);
    }

    internal static string ConvertString(StdString* s)
    {
        return s == null || s->m_chars == IntPtr.Zero ? string.Empty : Marshal.PtrToStringUni(s->m_chars, s->m_length);
    }
}
