// Stand-in for the outside OCA controller library (Oca.Ocf): the command handler controller that opens OCP.1
// sessions to devices (here: the device stand-in of stubs/Devices, found by host and port), the connect
// parameters base, the device builder and director of the local OCA device.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Oca.HostInterface.Interfaces;
using Oca.Occ.ControlClasses.Workers.BlockMatrix;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.EventSubscription;
using Stubs.Devices;

namespace Oca.Ocf
{
    /// <summary>Where and how to connect; the OCP.1 form is Oca.Ocp1.Ocp1ConnectParameters.</summary>
    public abstract partial class OcaConnectParameters
    {
        protected OcaConnectParameters() { }

        protected OcaConnectParameters(OcaString host, ushort port, bool secure, Ocp1ServiceBrowser serviceBrowser, OcaString deviceName, OcaString pskIdentity)
        {
            DestinationHostOrIPAddress = host ?? new OcaString();
            ConnectPort = port;
            ConnectSecure = secure;
            ServiceBrowser = serviceBrowser;
            DeviceName = deviceName ?? new OcaString();
            PskIdentity = pskIdentity ?? new OcaString();
        }

        public OcaString DestinationHostOrIPAddress { get; protected set; }
        public Ocp1ServiceBrowser ServiceBrowser { get; protected set; }
        public OcaString DeviceName { get; protected set; }
        public OcaString PskIdentity { get; protected set; }
        public ushort ConnectPort { get; protected set; }
        public bool ConnectSecure { get; protected set; }
    }

    public partial class ConnectionLostEventArgs : EventArgs
    {
        public ConnectionLostEventArgs(OcaSessionID sessionID) { SessionID = sessionID; }
        public OcaSessionID SessionID { get; }
    }

    /// <summary>An open session with a device.</summary>
    public sealed class OcaSession
    {
        internal OcaSession(OcaSessionID id, StandInDevice device, bool secure)
        {
            ID = id; Device = device; Secure = secure;
        }

        public OcaSessionID ID { get; }
        public StandInDevice Device { get; }
        public bool Secure { get; }
    }

    /// <summary>Base of the command handlers: message buffer size and the end of all sessions.</summary>
    public abstract partial class OcaCommandHandler : IDisposable
    {
        /// <summary>Size of the message buffer given to Initialize.</summary>
        public uint MessageBufferSize { get; private set; }

        /// <summary>A session ended without Disconnect (the device went away or restarted).</summary>
        public event EventHandler<ConnectionLostEventArgs> ConnectionLost;

        protected void OnConnectionLost(OcaSessionID sessionID)
        {
            ConnectionLost?.Invoke(this, new ConnectionLostEventArgs(sessionID));
        }

        public void Initialize(uint messageBufferSize)
        {
            MessageBufferSize = messageBufferSize;
        }

        /// <summary>Closes every open session.</summary>
        public abstract void Shutdown();

        public void Dispose()
        {
            Shutdown();
        }
    }

    public sealed partial class OcaCommandHandlerController : OcaCommandHandler
    {
        public override void Shutdown()
        {
            List<ushort> ids;
            lock (m_sessions) ids = m_sessions.Keys.ToList();
            foreach (ushort id in ids) Disconnect(id);
        }

        private static readonly OcaCommandHandlerController s_instance = new OcaCommandHandlerController();
        private readonly Dictionary<ushort, OcaSession> m_sessions = new Dictionary<ushort, OcaSession>();
        private ushort m_lastID;

        private OcaCommandHandlerController() { }

        public static OcaCommandHandlerController Instance => s_instance;

        public ushort HeartbeatTime { get; set; } = 30;

        /// <summary>
        /// Opens a session with the device at the parameters' host and port. A secure session needs the PSK
        /// stored for the identity (OcfHostInterface) to be the device's key. Invalid if no device answers.
        /// </summary>
        public OcaSessionID Connect(OcaONo networkONo, OcaConnectParameters parameters)
        {
            if (parameters == null) return OcaSessionID.Invalid;
            bool securePort;
            StandInDevice device = DeviceNetwork.Find(parameters.DestinationHostOrIPAddress, parameters.ConnectPort, out securePort);
            if (device == null || !device.IsOca || securePort != parameters.ConnectSecure || device.IsSecure != securePort)
            {
                return OcaSessionID.Invalid;
            }
            if (securePort)
            {
                byte[] key = OcfHostInterface.Instance.GetPsk(parameters.PskIdentity);
                if (key == null || !key.SequenceEqual(device.Psk)) return OcaSessionID.Invalid;
            }
            lock (m_sessions)
            {
                do { m_lastID = (ushort)(m_lastID == ushort.MaxValue ? 1 : m_lastID + 1); } while (m_sessions.ContainsKey(m_lastID));
                var session = new OcaSession(m_lastID, device, securePort);
                m_sessions.Add(m_lastID, session);
                device.Restarted += OnDeviceRestarted;
                device.StateChanged += OnDeviceStateChanged;
                return session.ID;
            }
        }

        public OcaBoolean Disconnect(OcaSessionID sessionID)
        {
            OcaSession session;
            lock (m_sessions)
            {
                if (!m_sessions.TryGetValue(sessionID, out session)) return false;
                m_sessions.Remove(sessionID);
            }
            session.Device.Restarted -= OnDeviceRestarted;
            session.Device.StateChanged -= OnDeviceStateChanged;
            session.Device.Unlock(sessionID);
            OcaSubscriptions.RemoveSession(sessionID);
            return true;
        }

        public OcaBoolean IsSessionIDValid(OcaSessionID sessionID)
        {
            lock (m_sessions) return m_sessions.ContainsKey(sessionID);
        }

        /// <summary>The session's open session, or null.</summary>
        public OcaSession GetSession(OcaSessionID sessionID)
        {
            lock (m_sessions) { OcaSession s; return m_sessions.TryGetValue(sessionID, out s) ? s : null; }
        }

        /// <summary>A device's state change: the device manager's PropertyChanged event to each session's subscribers.</summary>
        private void OnDeviceStateChanged(object sender, DeviceStateChangedEventArgs e)
        {
            List<OcaSession> sessions;
            lock (m_sessions) sessions = m_sessions.Values.Where(s => s.Device == sender).ToList();
            var ocaEvent = new Oca.Occ.DataTypes.EventSubscription.OcaEvent(Oca.Occ.Proxies.Managers.OcaDeviceManagerProxy.DeviceManagerONo,
                Oca.Occ.Proxies.Events.OcaRootEventHandler.PropertyChangedEventID);
            foreach (OcaSession s in sessions)
            {
                Oca.Occ.DataTypes.EventSubscription.OcaSubscriptions.Notify(s.ID, ocaEvent, Oca.Occ.Proxies.Managers.OcaDeviceManagerProxy.ToOca(e.State));
            }
        }

        private void OnDeviceRestarted(object sender, EventArgs e)
        {
            List<OcaSession> lost;
            lock (m_sessions)
            {
                lost = m_sessions.Values.Where(s => s.Device == sender).ToList();
                foreach (OcaSession s in lost) m_sessions.Remove(s.ID);
            }
            foreach (OcaSession s in lost)
            {
                s.Device.Restarted -= OnDeviceRestarted;
                s.Device.StateChanged -= OnDeviceStateChanged;
                OcaSubscriptions.RemoveSession(s.ID);
                OnConnectionLost(s.ID);
            }
        }
    }

    /// <summary>Builds the objects of the local OCA device (its managers).</summary>
    public partial class OcaDeviceBuilder
    {
        public OcaDeviceBuilder() { }

        /// <summary>Builds the device's managers; false if one fails.</summary>
        public virtual bool ConstructObjects()
        {
            return BuildFirmwareManager();
        }

        public virtual bool DestructObjects()
        {
            return DestroyFirmwareManager();
        }

        /// <summary>The local device has no firmware manager unless a platform builder makes one.</summary>
        public virtual bool BuildFirmwareManager() { return true; }

        public virtual bool DestroyFirmwareManager() { return true; }
    }

    /// <summary>Device builder of a local audio device.</summary>
    public partial class OcaAudioDeviceBuilder : OcaDeviceBuilder
    {
        public OcaAudioDeviceBuilder() { }
    }

    /// <summary>Runs the device builder of the local OCA device.</summary>
    public partial class OcaDirector
    {
        private readonly OcaDeviceBuilder m_builder;

        public OcaDirector(OcaDeviceBuilder builder, int threadCount, OcaBoolean a, OcaBoolean b)
        {
            m_builder = builder;
        }

        public void ConstructObjects() { m_builder?.ConstructObjects(); }

        public void DestructObjects() { m_builder?.DestructObjects(); }
    }
}
