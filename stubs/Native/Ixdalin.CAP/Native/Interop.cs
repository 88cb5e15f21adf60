// Stand-in for the native Interop functions of Ixdalin.CAP (029): one function per OCP proxy command; each runs
// the command on the session's device (stubs/Devices) and returns the device's OCP status.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Stubs.Devices;
using Stubs.Native.Cap;

namespace Ixdalin.CAP.Interop
{
    public static unsafe class Interop
    {
        private static OcpStack Stack => OcpStack.Instance;

        /// <summary>Lock owner id of an OCP session (OCA sessions use their own ids).</summary>
        private static int Owner(OcpSession s) => s.ID + 0x10000;

        public static int Lock(ushort sessionID, uint targetONo)
        {
            return Stack.Run(sessionID, s => s.Device.Lock(Owner(s)) ? OcpStack.Status.OK : OcpStack.Status.Locked);
        }

        public static int Unlock(ushort sessionID, uint targetONo)
        {
            return Stack.Run(sessionID, s => s.Device.Unlock(Owner(s)) ? OcpStack.Status.OK : OcpStack.Status.Locked);
        }

        public static bool BeginUnlock(ushort sessionID, uint targetONo, IntPtr context, out uint handle)
        {
            return Stack.Begin(sessionID, context, out handle, s => s.Device.Unlock(Owner(s)) ? OcpStack.Status.OK : OcpStack.Status.Locked);
        }

        public static int EndUnlock(uint handle) => Stack.TakeResult(handle, out byte[] _);

        public static int GetState(ushort sessionID, out byte state)
        {
            byte result = 0;
            int status = Stack.Run(sessionID, s => { result = OcpStack.ToOcp(s.Device.State); return OcpStack.Status.OK; });
            state = result;
            return status;
        }

        public static int GetSerialNumber(ushort sessionID, out string serial) => Get(sessionID, d => d.Serial, out serial);

        public static int GetNodeName(ushort sessionID, out string name) => Get(sessionID, d => d.Name, out name);

        public static int GetUserInventoryCode(ushort sessionID, out string inventoryCode) => Get(sessionID, d => d.InventoryCode, out inventoryCode);

        public static int GetRole(ushort sessionID, out string role) => Get(sessionID, d => d.Role, out role);

        public static int GetModelID(ushort sessionID, out uint modelID) => Get(sessionID, d => d.ModelId, out modelID);

        public static int GetMACAddress(ushort sessionID, out byte[] macAddress) => Get(sessionID, d => d.MacAddress, out macAddress);

        public static int GetIPAddress(ushort sessionID, out string ipAddress) => Get(sessionID, d => d.IpAddress, out ipAddress);

        /// <summary>Reads a property of the session's device.</summary>
        private static int Get<T>(ushort sessionID, Func<StandInDevice, T> property, out T value)
        {
            T result = default(T);
            int status = Stack.Run(sessionID, s => { result = property(s.Device); return OcpStack.Status.OK; });
            value = result;
            return status;
        }

        public static int GetComponentVersions(ushort sessionID, out OcpVersion[] versions)
        {
            OcpVersion[] result = null;
            int status = Stack.Run(sessionID, s =>
            {
                result = s.Device.Versions.Select(v => new OcpVersion { component = v.Component, major = v.Major, minor = v.Minor, build = v.Build }).ToArray();
                return OcpStack.Status.OK;
            });
            versions = result ?? new OcpVersion[0];
            return status;
        }

        /// <summary>Host processor update: the device restarts into its updater and waits there for image data.</summary>
        public static int StartHostProcessorImageUpdate(ushort sessionID)
        {
            return Stack.Run(sessionID, s => s.Device.BeginHostProcessorUpdate() ? OcpStack.Status.OK : OcpStack.Status.InvalidRequest);
        }

        public static bool BeginSendHostProcessorImageData(ushort sessionID, uint packetNumber, byte[] data, IntPtr context, out uint handle)
        {
            byte[] copy = (byte[])(data ?? new byte[0]).Clone();
            return Stack.Begin(sessionID, context, out handle, s => s.Device.AddImageData(packetNumber, copy) ? OcpStack.Status.OK : OcpStack.Status.InvalidRequest);
        }

        public static int EndSendHostProcessorImageData(uint handle) => Stack.TakeResult(handle, out byte[] _);

        public static bool BeginVerifyHostProcessorImage(ushort sessionID, uint crc, IntPtr context, out uint handle)
        {
            return Stack.Begin(sessionID, context, out handle, s => s.Device.VerifyImage(crc) ? OcpStack.Status.OK : OcpStack.Status.ProcessingFailed);
        }

        public static int EndVerifyHostProcessorImage(uint handle) => Stack.TakeResult(handle, out byte[] _);

        /// <summary>Ends the host processor update: a verified image is installed (the device restarts), else it is dropped.</summary>
        public static bool AbortHostProcessorImageUpdate(ushort sessionID)
        {
            return Stack.Run(sessionID, s => s.Device.FinishImageUpdate() ? OcpStack.Status.OK : OcpStack.Status.ProcessingFailed) == OcpStack.Status.OK;
        }

        /// <summary>CAP module update: the device pulls the image by TFTP from host:port and installs it.</summary>
        public static int BeginCAPModuleUpdate(ushort sessionID, string host, ushort port, string fileName)
        {
            return Stack.Run(sessionID, s =>
            {
                if (s.Device.LockedBy != 0 && s.Device.LockedBy != Owner(s)) return OcpStack.Status.Locked;
                s.Device.BeginTftpUpdate(CapModuleComponent, host, port, fileName);
                return OcpStack.Status.OK;
            });
        }

        /// <summary>Component code a device stores a CAP module image under (unless the image names its component).</summary>
        public const ushort CapModuleComponent = 0xFFFF;

        public static void* AllocateEventHandler(int size)
        {
            IntPtr p = Marshal.AllocHGlobal(size);
            for (int i = 0; i < size; i++) Marshal.WriteByte(p, i, 0);
            return (void*)p;
        }

        public static ProxyEventHandler* CreateEventHandler(ProxyEventHandler* p, ushort sessionID)
        {
            p->SessionID = sessionID;
            p->eventHandler = null;
            return p;
        }

        public static void Subscribe(ProxyEventHandler* p) { Stack.Subscribe(p); }

        public static void Unsubscribe(ProxyEventHandler* p) { Stack.Unsubscribe(p); }

        public static void Delete(ProxyEventHandler* p)
        {
            if (p == null) return;
            Stack.Unsubscribe(p);
            Marshal.FreeHGlobal((IntPtr)p);
        }

        /// <summary>Native event handler of a device manager proxy calling back (session, emitter, state).</summary>
        public static OcpDeviceManagerProxy.EventHandler* CreateStateChangedHandler(Action<ushort, uint, byte> callback)
        {
            var p = (OcpDeviceManagerProxy.EventHandler*)Marshal.AllocHGlobal(sizeof(OcpDeviceManagerProxy.EventHandler));
            p->Callback = GCHandle.ToIntPtr(GCHandle.Alloc(callback));
            return p;
        }

        public static void DeleteStateChangedHandler(OcpDeviceManagerProxy.EventHandler* p)
        {
            if (p == null) return;
            if (p->Callback != IntPtr.Zero) GCHandle.FromIntPtr(p->Callback).Free();
            Marshal.FreeHGlobal((IntPtr)p);
        }
    }
}
