// Stand-in for the native half of Ixdalin.CAP (029): the OCP (CAP) command handler of the C++ library, its
// sessions to devices and the per-method Interop functions the managed proxies call. Sessions reach the device
// stand-in (stubs/Devices) by host and port; each native object is unmanaged memory holding a handle to its state.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using Stubs.Devices;
using Stubs.Native;

/// <summary>Native OCP command handler (base).</summary>
public struct OcpCommandHandler { public IntPtr State; }

/// <summary>Native OCP command handler controller: sessions, commands and responses.</summary>
public unsafe struct OcpCommandHandlerController
{
    public IntPtr State;

    /// <summary>Native callback interface for responses.</summary>
    public struct IAsyncDelegate { public IntPtr Callback; }

    /// <summary>Native callback interface for lost connections.</summary>
    public struct IConnectionLostDelegate { public IntPtr Callback; }

    private static Stubs.Native.Cap.OcpStack Stack => Stubs.Native.Cap.OcpStack.Instance;

    public ushort get_HeartbeatTime() => Stack.HeartbeatTime;

    public void set_HeartbeatTime(ushort value) { Stack.HeartbeatTime = value; }

    public void add_ConnectionLost(IConnectionLostDelegate* d) { Stack.AddConnectionLost(d); }

    public void remove_ConnectionLost(IConnectionLostDelegate* d) { Stack.RemoveConnectionLost(d); }

    /// <summary>The callback object through which answers to the proxies' commands arrive.</summary>
    public void set_AsyncDelegate(IAsyncDelegate* d) { Stack.SetAsyncCallback(d->Callback); }

    /// <summary>Opens a session with the OCP device at host and port; 0 if none answers or it refuses the key.</summary>
    public ushort Connect(string host, ushort port, bool secure, string pskIdentity) => Stack.Connect(host, port, secure, pskIdentity);

    /// <summary>PSK identity of connections that name none (setting Ocp.DefaultPskIdentity).</summary>
    public string get_DefaultPskIdentity() => NativeSettings.Get("Ocp.DefaultPskIdentity");

    public bool SetPskKey(byte[] key) => Stack.SetPsk(key);

    public bool Disconnect(ushort sessionID) => Stack.Disconnect(sessionID);

    public bool IsSessionIDValid(ushort sessionID) => Stack.Session(sessionID) != null;

    public byte* GetCommandBuffer(ushort bufferSize, uint* handle) => Stack.GetCommandBuffer(bufferSize, handle);

    /// <summary>A command without response: sent if the session is open.</summary>
    public bool SendCommand(ushort sessionID, uint targetONo, OcpMethodID* methodID, uint handle)
    {
        return Stack.Execute(sessionID, targetONo, *methodID, handle, out byte[] _) == Stubs.Native.Cap.OcpStack.StatusOK;
    }

    public int SendCommandWithResponse(ushort sessionID, uint targetONo, OcpMethodID* methodID, uint handle, byte** outputParameters, ushort* outputParamSize)
    {
        int status = Stack.Execute(sessionID, targetONo, *methodID, handle, out byte[] output);
        Stubs.Native.Cap.OcpStack.CopyOut(output, outputParameters, outputParamSize);
        return status;
    }

    public bool BeginSendCommandWithResponse(ushort sessionID, uint targetONo, OcpMethodID* methodID, uint handle, IAsyncDelegate* callback, void* context)
    {
        if (Stack.Session(sessionID) == null) return false;
        OcpMethodID method = *methodID;
        Stack.RunAsync(handle, callback, context, () => { int s = Stack.Execute(sessionID, targetONo, method, handle, out byte[] o); return Tuple.Create(s, o); });
        return true;
    }

    public int EndSendCommandWithResponse(uint handle, byte** outputParameters, ushort* outputParamSize)
    {
        int status = Stack.TakeResult(handle, out byte[] output);
        Stubs.Native.Cap.OcpStack.CopyOut(output, outputParameters, outputParamSize);
        return status;
    }
}

/// <summary>Native OCP method id: class level and method index.</summary>
public struct OcpMethodID { public ushort Level; public ushort Index; }

public struct OcpClassID { public ushort Level; public ushort Id; }

public struct OcpEventID { public ushort Level; public ushort Index; }

public struct OcpEvent { public uint EmitterONo; public OcpEventID EventID; }

public struct OcpSubscription { public OcpEvent Event; public uint SubscriberONo; }

/// <summary>Native component version, as the device reports it.</summary>
public struct OcpVersion { public ushort component; public uint major; public uint minor; public uint build; }

/// <summary>Native network configuration: IPv4 address as text handle.</summary>
public struct OcpNetworkConfigurationEx { public IntPtr IPAddress; }

public struct OcpRootProxy
{
    /// <summary>Native event handler of a proxy: a handle to its managed callback.</summary>
    public struct EventHandler { public IntPtr Callback; }
}

public struct OcpDeviceManagerProxy
{
    /// <summary>Native state-changed handler of a device manager proxy: a handle to its managed callback.</summary>
    public struct EventHandler { public IntPtr Callback; }
}

/// <summary>Native event handler of a proxy: its session and the proxy-specific handler it forwards to.</summary>
public unsafe struct ProxyEventHandler
{
    public ushort SessionID;
    public OcpRootProxy.EventHandler* eventHandler;
}

/// <summary>Native response callback object of the controller.</summary>
public struct ControllerAsyncDelegate { public OcpCommandHandlerController.IAsyncDelegate Base; }

/// <summary>Native lost-connection callback object of the controller.</summary>
public struct ControllerConnectionLostDelegate { public OcpCommandHandlerController.IConnectionLostDelegate Base; }
