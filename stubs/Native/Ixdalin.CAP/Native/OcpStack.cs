// Stand-in for the native OCP (CAP) protocol stack of Ixdalin.CAP: sessions to the OCP devices of the device
// stand-in, the PSK for TLS connections, asynchronous responses and the device events the proxies subscribe to.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using Stubs.Devices;

namespace Stubs.Native.Cap
{
    public sealed class OcpSession
    {
        internal OcpSession(ushort id, StandInDevice device, bool secure) { ID = id; Device = device; Secure = secure; }
        public ushort ID { get; }
        public StandInDevice Device { get; }
        public bool Secure { get; }
    }

    public sealed unsafe class OcpStack
    {
        public const int StatusOK = 0;
        public const int StatusBadMethod = 11;

        public static readonly OcpStack Instance = new OcpStack();

        private readonly object m_lock = new object();
        private readonly Dictionary<ushort, OcpSession> m_sessions = new Dictionary<ushort, OcpSession>();
        private readonly Dictionary<uint, Tuple<int, byte[]>> m_results = new Dictionary<uint, Tuple<int, byte[]>>();
        private readonly Dictionary<uint, IntPtr> m_buffers = new Dictionary<uint, IntPtr>();
        private readonly List<IntPtr> m_connectionLost = new List<IntPtr>();
        private readonly HashSet<IntPtr> m_eventHandlers = new HashSet<IntPtr>();
        private ushort m_lastSession;
        private int m_lastHandle;
        private byte[] m_psk;

        public ushort HeartbeatTime { get; set; } = 30;

        /// <summary>PSK of TLS connections (SetPskKey).</summary>
        public bool SetPsk(byte[] key)
        {
            if (key == null || key.Length == 0) return false;
            lock (m_lock) m_psk = (byte[])key.Clone();
            return true;
        }

        /// <summary>Opens a session with the OCP device at host and port (secure: port + 1, PSK must be the device's key).</summary>
        public ushort Connect(string host, ushort port, bool secure, string pskIdentity)
        {
            bool securePort;
            StandInDevice device = DeviceNetwork.Find(host, port, out securePort);
            if (device == null || device.IsOca || securePort != secure) return 0;
            if (secure)
            {
                byte[] psk;
                lock (m_lock) psk = m_psk;
                if (psk == null || string.IsNullOrEmpty(pskIdentity) || !psk.SequenceEqual(device.Psk)) return 0;
            }
            lock (m_lock)
            {
                do { m_lastSession = (ushort)(m_lastSession == ushort.MaxValue ? 1 : m_lastSession + 1); } while (m_sessions.ContainsKey(m_lastSession));
                m_sessions.Add(m_lastSession, new OcpSession(m_lastSession, device, secure));
                device.Restarted += OnDeviceRestarted;
                device.StateChanged += OnDeviceStateChanged;
                return m_lastSession;
            }
        }

        public bool Disconnect(ushort sessionID)
        {
            OcpSession s;
            lock (m_lock)
            {
                if (!m_sessions.TryGetValue(sessionID, out s)) return false;
                m_sessions.Remove(sessionID);
            }
            Detach(s);
            return true;
        }

        public OcpSession Session(ushort sessionID)
        {
            lock (m_lock) { OcpSession s; return m_sessions.TryGetValue(sessionID, out s) ? s : null; }
        }

        public uint NewHandle() => (uint)Interlocked.Increment(ref m_lastHandle);

        public byte* GetCommandBuffer(ushort size, uint* handle)
        {
            uint h = NewHandle();
            IntPtr p = Marshal.AllocHGlobal(Math.Max(1, (int)size));
            lock (m_lock) m_buffers[h] = p;
            *handle = h;
            return (byte*)p;
        }

        /// <summary>A generic command: the device stand-in answers only the methods its proxies name, others with BadMethod.</summary>
        public int Execute(ushort sessionID, uint targetONo, OcpMethodID methodID, uint handle, out byte[] output)
        {
            output = new byte[0];
            lock (m_lock)
            {
                IntPtr p;
                if (m_buffers.TryGetValue(handle, out p)) { Marshal.FreeHGlobal(p); m_buffers.Remove(handle); }
            }
            return Session(sessionID) == null ? Status.Disconnected : StatusBadMethod;
        }

        public static void CopyOut(byte[] output, byte** outputParameters, ushort* outputParamSize)
        {
            output = output ?? new byte[0];
            IntPtr p = Marshal.AllocHGlobal(Math.Max(1, output.Length));
            Marshal.Copy(output, 0, p, output.Length);
            *outputParameters = (byte*)p;
            *outputParamSize = (ushort)output.Length;
        }

        /// <summary>Runs a command off the caller's thread; its result waits for TakeResult, the callback gets (handle, context).</summary>
        public void RunAsync(uint handle, OcpCommandHandlerController.IAsyncDelegate* callback, void* context, Func<Tuple<int, byte[]>> command)
        {
            IntPtr cb = callback == null ? IntPtr.Zero : callback->Callback;
            IntPtr ctx = (IntPtr)context;
            ThreadPool.QueueUserWorkItem(_ =>
            {
                Tuple<int, byte[]> result = command();
                lock (m_lock) m_results[handle] = result;
                if (cb != IntPtr.Zero) ((Action<uint, IntPtr>)GCHandle.FromIntPtr(cb).Target)(handle, ctx);
            });
        }

        /// <summary>Begins a device command of a session; false without the session.</summary>
        public bool Begin(ushort sessionID, IntPtr context, out uint handle, Func<OcpSession, int> command)
        {
            handle = NewHandle();
            OcpSession s = Session(sessionID);
            if (s == null) return false;
            IntPtr cb;
            lock (m_lock) cb = m_asyncCallback;
            uint h = handle;
            ThreadPool.QueueUserWorkItem(_ =>
            {
                int status = command(s);
                lock (m_lock) m_results[h] = Tuple.Create(status, new byte[0]);
                if (cb != IntPtr.Zero) ((Action<uint, IntPtr>)GCHandle.FromIntPtr(cb).Target)(h, context);
            });
            return true;
        }

        private IntPtr m_asyncCallback;

        /// <summary>The controller's response callback (ControllerAsyncDelegate) the proxy commands answer through.</summary>
        public void SetAsyncCallback(IntPtr callback)
        {
            lock (m_lock) m_asyncCallback = callback;
        }

        /// <summary>Result of an answered command; InvalidHandle for an unknown or pending handle.</summary>
        public int TakeResult(uint handle, out byte[] output)
        {
            lock (m_lock)
            {
                Tuple<int, byte[]> r;
                if (!m_results.TryGetValue(handle, out r)) { output = new byte[0]; return Status.InvalidHandle; }
                m_results.Remove(handle);
                output = r.Item2;
                return r.Item1;
            }
        }

        /// <summary>Runs a device command of a session at once; Disconnected without the session.</summary>
        public int Run(ushort sessionID, Func<OcpSession, int> command)
        {
            OcpSession s = Session(sessionID);
            return s == null ? Status.Disconnected : command(s);
        }

        public void AddConnectionLost(OcpCommandHandlerController.IConnectionLostDelegate* d)
        {
            lock (m_lock) if (d != null) m_connectionLost.Add(d->Callback);
        }

        public void RemoveConnectionLost(OcpCommandHandlerController.IConnectionLostDelegate* d)
        {
            lock (m_lock) if (d != null) m_connectionLost.Remove(d->Callback);
        }

        /// <summary>Registers a proxy's native event handler for its session's device events.</summary>
        public void Subscribe(ProxyEventHandler* handler)
        {
            lock (m_lock) if (handler != null) m_eventHandlers.Add((IntPtr)handler);
        }

        public void Unsubscribe(ProxyEventHandler* handler)
        {
            lock (m_lock) m_eventHandlers.Remove((IntPtr)handler);
        }

        /// <summary>A device state change: each subscribed proxy of a session to the device gets StateChanged.</summary>
        private void OnDeviceStateChanged(object sender, DeviceStateChangedEventArgs e)
        {
            var targets = new List<KeyValuePair<ushort, IntPtr>>();
            lock (m_lock)
            {
                foreach (IntPtr h in m_eventHandlers)
                {
                    var p = (ProxyEventHandler*)h;
                    OcpSession s;
                    if (p->eventHandler != null && p->eventHandler->Callback != IntPtr.Zero &&
                        m_sessions.TryGetValue(p->SessionID, out s) && s.Device == sender)
                    {
                        targets.Add(new KeyValuePair<ushort, IntPtr>(p->SessionID, p->eventHandler->Callback));
                    }
                }
            }
            foreach (var t in targets)
            {
                var cb = GCHandle.FromIntPtr(t.Value).Target as Action<ushort, uint, byte>;
                cb?.Invoke(t.Key, DeviceManagerONo, ToOcp(e.State));
            }
        }

        private void OnDeviceRestarted(object sender, EventArgs e)
        {
            List<OcpSession> lost;
            List<IntPtr> callbacks;
            lock (m_lock)
            {
                lost = m_sessions.Values.Where(s => s.Device == sender).ToList();
                foreach (OcpSession s in lost) m_sessions.Remove(s.ID);
                callbacks = m_connectionLost.ToList();
            }
            foreach (OcpSession s in lost)
            {
                Detach(s);
                foreach (IntPtr cb in callbacks) ((Action<ushort>)GCHandle.FromIntPtr(cb).Target)(s.ID);
            }
        }

        private void Detach(OcpSession s)
        {
            s.Device.Restarted -= OnDeviceRestarted;
            s.Device.StateChanged -= OnDeviceStateChanged;
            s.Device.Unlock(s.ID + 0x10000);
        }

        public const uint DeviceManagerONo = 1;

        /// <summary>OCP device state byte of a device state (OcpDeviceState values).</summary>
        public static byte ToOcp(DeviceState state)
        {
            switch (state)
            {
                case DeviceState.Operational: return OcpState.Operational;
                case DeviceState.Updating: return OcpState.Updating;
                case DeviceState.UpdateFailed: return OcpState.UpdateFailed;
                case DeviceState.Failsafe: return OcpState.Failsafe;
                case DeviceState.Initializing: return OcpState.InitSoftwareUpdate;
                default: return OcpState.Error;
            }
        }

        /// <summary>OCP status codes the stack itself returns (OcpStatus values).</summary>
        public static class Status
        {
            public const int OK = 0;
            public const int Locked = 3;
            public const int BadFormat = 4;
            public const int InvalidRequest = 9;
            public const int ProcessingFailed = 10;
            public const int Disconnected = 0x102;
            public const int InvalidHandle = 0x107;
        }

        /// <summary>OCP device state bytes (OcpDeviceState values).</summary>
        public static class OcpState
        {
            public const byte Operational = 1;
            public const byte Updating = 2;
            public const byte UpdateFailed = 3;
            public const byte Failsafe = 4;
            public const byte Error = 5;
            public const byte InitSoftwareUpdate = 9;
        }
    }
}
