// Stand-in for the outside OCA controller library (Oca.Occ.ControlClasses, Oca.Occ.Proxies.Events /
// .Managers.Events): the local OCA objects (root block, agents, networks, event handlers) and the event data.
using System;
using System.Collections.Generic;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.EventSubscription;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;

namespace Oca.Occ.ControlClasses
{
    /// <summary>Base of every local OCA object.</summary>
    public partial class OcaRoot : IDisposable
    {
        protected OcaRoot() { }

        protected OcaRoot(OcaONo objectNumber, OcaBoolean lockable, OcaString role)
        {
            ObjectNumber = objectNumber; Lockable = lockable; Role = role ?? new OcaString();
        }

        public OcaONo ObjectNumber { get; protected set; }
        public OcaBoolean Lockable { get; protected set; }
        public OcaString Role { get; protected set; }

        /// <summary>Native object of the object (an opaque handle the protocol forms set).</summary>
        public IntPtr Native { get; protected set; }

        public virtual void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}

namespace Oca.Occ.ControlClasses.Managers
{
    /// <summary>Base of the managers of the local OCA device.</summary>
    public partial class OcaManager : Oca.Occ.ControlClasses.OcaRoot
    {
        /// <summary>Set once a derived manager has released its resources.</summary>
        protected bool m_bDisposed;

        protected OcaManager() { }

        protected OcaManager(OcaONo objectNumber, OcaString role) : base(objectNumber, false, role) { }

        public bool IsInitialized { get; private set; }

        /// <summary>Adds the manager to the local device (its root block).</summary>
        public virtual OcaBoolean Initialize()
        {
            IsInitialized = true;
            Oca.Occ.ControlClasses.Workers.BlockMatrix.OcaBlock.RootBlock.AddObject(this);
            return true;
        }

        /// <summary>Takes the manager out of the local device.</summary>
        public virtual OcaBoolean Shutdown()
        {
            bool wasInitialized = IsInitialized;
            IsInitialized = false;
            Oca.Occ.ControlClasses.Workers.BlockMatrix.OcaBlock.RootBlock.RemoveObject(ObjectNumber);
            return wasInitialized;
        }
    }

    /// <summary>Firmware manager of the local OCA device (ONo 3).</summary>
    public partial class OcaFirmwareManager : OcaManager
    {
        protected OcaFirmwareManager() : base(new OcaONo(3), new OcaString("FirmwareManager")) { }
    }

    /// <summary>Device time manager of the local OCA device (ONo 10).</summary>
    public partial class OcaDeviceTimeManager : OcaManager
    {
        protected OcaDeviceTimeManager() : base(new OcaONo(10), new OcaString("DeviceTimeManager")) { }
    }
}

namespace Oca.Occ.ControlClasses.Agents
{
    public partial class OcaAgent : Oca.Occ.ControlClasses.OcaRoot
    {
        protected OcaAgent() { }
        protected OcaAgent(OcaONo objectNumber, OcaBoolean lockable, OcaString role) : base(objectNumber, lockable, role) { }
    }

    /// <summary>Local object whose OnEvent method receives the notifications of a subscription.</summary>
    public partial class OcaEventHandler : OcaAgent
    {
        /// <summary>Method id of OnEvent (class level 3, method 1).</summary>
        public static readonly OcaMethodID OnEventMethodID = new OcaMethodID(3, 1);

        protected OcaEventHandler() { }
        public OcaEventHandler(OcaONo objectNumber, OcaBoolean lockable, OcaString role) : base(objectNumber, lockable, role) { }

        /// <summary>A notification for this handler.</summary>
        public virtual void OnEvent(OcaSessionID sessionID, OcaEvent ocaEvent, object eventData) { }
    }

    /// <summary>Base of the network control classes of the local device.</summary>
    public partial class OcaNetwork : OcaAgent
    {
        protected OcaNetwork() { }
        protected OcaNetwork(OcaONo objectNumber, OcaBoolean lockable, OcaString role) : base(objectNumber, lockable, role) { }

        private bool m_initialized;
        private bool m_running;

        /// <summary>Prepares the network once; false if it is already initialized.</summary>
        public virtual OcaBoolean Initialize(int a, int b, int c, uint messageBufferSize)
        {
            if (m_initialized) return false;
            m_initialized = true;
            return true;
        }

        /// <summary>Starts an initialized network that is not running; InvalidRequest otherwise.</summary>
        public virtual OcaStatus Startup()
        {
            if (!m_initialized || m_running) return OcaStatus.InvalidRequest;
            m_running = true;
            return OcaStatus.OK;
        }

        /// <summary>Stops a running network; InvalidRequest if it is not running.</summary>
        public virtual OcaStatus Shutdown()
        {
            if (!m_running) return OcaStatus.InvalidRequest;
            m_running = false;
            return OcaStatus.OK;
        }

        /// <summary>Undoes Initialize (and a Startup not shut down).</summary>
        public virtual void Teardown() { m_initialized = m_running = false; }
    }
}

namespace Oca.Occ.ControlClasses.Workers.BlockMatrix
{
    /// <summary>Block of the local device; RootBlock holds the device's objects.</summary>
    public partial class OcaBlock : Oca.Occ.ControlClasses.OcaRoot
    {
        /// <summary>Class id of OcaBlock (AES70: 1.1.3).</summary>
        public static string ClassID => "1.1.3";

        public static readonly OcaONo RootBlockObjectNumber = new OcaONo(100);
        private static readonly OcaBlock s_root = new OcaBlock(RootBlockObjectNumber, false, new OcaString("Root"));
        private static uint s_lastONo = 10000;
        private readonly Dictionary<uint, Oca.Occ.ControlClasses.OcaRoot> m_members = new Dictionary<uint, Oca.Occ.ControlClasses.OcaRoot>();

        public OcaBlock(OcaONo objectNumber, OcaBoolean lockable, OcaString role) : base(objectNumber, lockable, role) { }

        public static OcaBlock RootBlock => s_root;

        /// <summary>An object number no local object has yet.</summary>
        public static OcaONo GetNewObjectNumber()
        {
            lock (s_root.m_members) return new OcaONo(++s_lastONo);
        }

        public OcaBoolean AddObject(Oca.Occ.ControlClasses.OcaRoot member)
        {
            lock (m_members)
            {
                if (member == null || m_members.ContainsKey(member.ObjectNumber)) return false;
                m_members.Add(member.ObjectNumber, member);
                return true;
            }
        }

        public OcaBoolean RemoveObject(OcaONo objectNumber)
        {
            lock (m_members) return m_members.Remove(objectNumber);
        }

        public Oca.Occ.ControlClasses.OcaRoot FindObject(OcaONo objectNumber)
        {
            lock (m_members) { Oca.Occ.ControlClasses.OcaRoot r; return m_members.TryGetValue(objectNumber, out r) ? r : null; }
        }
    }
}

namespace Oca.Occ.Proxies.Events
{
    public partial class OcaEventArgs : EventArgs
    {
        public OcaEventArgs(OcaSessionID sessionID, OcaONo emitterONo) { SessionID = sessionID; EmitterONo = emitterONo; }
        public OcaSessionID SessionID { get; }
        public OcaONo EmitterONo { get; }
    }

    public static partial class OcaRootEventHandler
    {
        /// <summary>PropertyChanged event of OcaRoot (class level 1, event 1).</summary>
        public static readonly OcaEventID PropertyChangedEventID = new OcaEventID(1, 1);
    }
}

namespace Oca.Occ.Proxies.Managers.Events
{
    public partial class OcaDeviceManagerStateChangedEventArgs : Oca.Occ.Proxies.Events.OcaEventArgs
    {
        public OcaDeviceManagerStateChangedEventArgs(OcaSessionID sessionID, OcaONo emitterONo, OcaDeviceState state)
            : base(sessionID, emitterONo)
        {
            DeviceState = state;
        }

        public OcaDeviceState DeviceState { get; }
    }

    /// <summary>Event handler object for device manager notifications: raises StateChanged on a State change.</summary>
    public partial class OcaDeviceManagerEventHandler : Oca.Occ.ControlClasses.Agents.OcaEventHandler
    {
        public OcaDeviceManagerEventHandler(OcaONo objectNumber, OcaBoolean lockable, OcaString role) : base(objectNumber, lockable, role) { }

        public event EventHandler<OcaDeviceManagerStateChangedEventArgs> StateChanged;

        public override void OnEvent(OcaSessionID sessionID, OcaEvent ocaEvent, object eventData)
        {
            if (ocaEvent.EventID.Equals(Oca.Occ.Proxies.Events.OcaRootEventHandler.PropertyChangedEventID) && eventData is OcaDeviceState)
            {
                StateChanged?.Invoke(this, new OcaDeviceManagerStateChangedEventArgs(sessionID, ocaEvent.EmitterONo, (OcaDeviceState)eventData));
            }
        }
    }
}
