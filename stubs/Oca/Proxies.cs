// Stand-in for the outside OCA controller library (Oca.Occ.Proxies.*): controller-side proxies of a device's
// OCA objects. Each command goes through the session (Oca.Ocf.OcaCommandHandlerController) to the device
// stand-in (stubs/Devices) and returns the device's answer; Begin*/End* commands answer through ResponseReceived.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using Oca.Ocf;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.EventSubscription;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.DataTypes.Network;
using Stubs.Devices;

namespace Oca.Occ.Proxies
{
    public partial class ResponseReceivedEventArgs : EventArgs
    {
        public ResponseReceivedEventArgs(OcaUint32 handle, IntPtr context) { Handle = handle; Context = context; }
        public OcaUint32 Handle { get; }
        public IntPtr Context { get; }
    }

    /// <summary>Proxy of an OCA object of a device, reached over a session.</summary>
    public partial class OcaRootProxy : IDisposable
    {
        private static int s_lastHandle;
        private readonly Dictionary<uint, OcaStatus> m_results = new Dictionary<uint, OcaStatus>();

        public OcaRootProxy(OcaSessionID sessionID, OcaONo targetONo)
        {
            SessionID = sessionID;
            TargetONo = targetONo;
        }

        public OcaSessionID SessionID { get; }
        public OcaONo TargetONo { get; }

        /// <summary>Answer to a Begin* command, with the handle the command returned.</summary>
        public event EventHandler<ResponseReceivedEventArgs> ResponseReceived;

        protected OcaSession Session => OcaCommandHandlerController.Instance.GetSession(SessionID);

        /// <summary>Runs a command against the session's device; LOST_CONNECTION without a session.</summary>
        protected OcaStatus Execute(Func<OcaSession, OcaStatus> command)
        {
            OcaSession session = Session;
            return session == null ? OcaStatus.LOST_CONNECTION : command(session);
        }

        /// <summary>Sends a command whose answer comes later through ResponseReceived (and End*).</summary>
        protected OcaBoolean BeginCommand(Func<OcaSession, OcaStatus> command, out OcaUint32 handle, IntPtr context)
        {
            OcaSession session = Session;
            uint h = (uint)Interlocked.Increment(ref s_lastHandle);
            handle = h;
            if (session == null) return false;
            ThreadPool.QueueUserWorkItem(_ =>
            {
                OcaStatus status = command(session);
                lock (m_results) m_results[h] = status;
                ResponseReceived?.Invoke(this, new ResponseReceivedEventArgs(h, context));
            });
            return true;
        }

        /// <summary>Result of a Begin* command once answered; InvalidRequest for an unknown or pending handle.</summary>
        protected OcaStatus EndCommand(OcaUint32 handle)
        {
            lock (m_results)
            {
                OcaStatus status;
                if (!m_results.TryGetValue((uint)handle, out status)) return OcaStatus.InvalidRequest;
                m_results.Remove((uint)handle);
                return status;
            }
        }

        public OcaStatus Lock()
        {
            return Execute(s => s.Device.Lock(s.ID) ? OcaStatus.OK : OcaStatus.Locked);
        }

        public OcaStatus Unlock()
        {
            return Execute(s => s.Device.Unlock(s.ID) ? OcaStatus.OK : OcaStatus.Locked);
        }

        public OcaBoolean BeginUnlock(out OcaUint32 handle, IntPtr context)
        {
            return BeginCommand(s => s.Device.Unlock(s.ID) ? OcaStatus.OK : OcaStatus.Locked, out handle, context);
        }

        public OcaStatus EndUnlock(OcaUint32 handle) { return EndCommand(handle); }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}

namespace Oca.Occ.Proxies.Agents
{
    public partial class OcaAgentProxy : Oca.Occ.Proxies.OcaRootProxy
    {
        public OcaAgentProxy(OcaSessionID sessionID, OcaONo targetONo) : base(sessionID, targetONo) { }
    }

    /// <summary>Proxy of a network object of the device.</summary>
    public partial class OcaNetworkProxy : OcaAgentProxy
    {
        public OcaNetworkProxy(OcaSessionID sessionID, OcaONo targetONo) : base(sessionID, targetONo) { }

        /// <summary>The device's network answers OCP.1 (the protocol of the session); BadONo for an object it does not have.</summary>
        public OcaStatus GetControlProtocol(out OcaNetworkControlProtocol protocol)
        {
            OcaNetworkControlProtocol result = OcaNetworkControlProtocol.None;
            OcaStatus status = Execute(s =>
            {
                if (s.Device.NetworkONo != TargetONo.Value) return OcaStatus.BadONo;
                result = OcaNetworkControlProtocol.OCP1;
                return OcaStatus.OK;
            });
            protocol = result;
            return status;
        }

        /// <summary>The device's interface: OCP.1 form (ifIndex, IP address, MAC) as OcaNetworkSystemInterfaceID.</summary>
        public OcaStatus GetSystemInterfaces(out ReadOnlyCollection<OcaNetworkSystemInterfaceID> interfaces)
        {
            var list = new List<OcaNetworkSystemInterfaceID>();
            OcaStatus status = Execute(s =>
            {
                if (s.Device.NetworkONo != TargetONo.Value) return OcaStatus.BadONo;
                list.Add(new OcaNetworkSystemInterfaceID(s.Device.InterfaceIndex, s.Device.IpAddress, s.Device.MacAddress));
                return OcaStatus.OK;
            });
            interfaces = list.AsReadOnly();
            return status;
        }
    }
}

namespace Oca.Occ.Proxies.Managers
{
    public partial class OcaManagerProxy : Oca.Occ.Proxies.OcaRootProxy
    {
        public OcaManagerProxy(OcaSessionID sessionID, OcaONo targetONo) : base(sessionID, targetONo) { }
    }

    /// <summary>Proxy of the device manager (ONo 1).</summary>
    public partial class OcaDeviceManagerProxy : OcaManagerProxy
    {
        public static readonly OcaONo DeviceManagerONo = new OcaONo(1);

        public OcaDeviceManagerProxy(OcaSessionID sessionID) : base(sessionID, DeviceManagerONo) { }

        public OcaStatus GetState(out OcaDeviceState state)
        {
            OcaDeviceState result = OcaDeviceState.None;
            OcaStatus status = Execute(s => { result = ToOca(s.Device.State); return OcaStatus.OK; });
            state = result;
            return status;
        }

        public OcaStatus GetModelGUID(out OcaModelGUID modelGUID)
        {
            OcaModelGUID result = default(OcaModelGUID);
            OcaStatus status = Execute(s => { result = new OcaModelGUID(((ulong)s.Device.ManufacturerCode << 32) | s.Device.ModelId); return OcaStatus.OK; });
            modelGUID = result;
            return status;
        }

        public OcaStatus GetDeviceName(out OcaString name) { return Get(d => d.Name, out name); }
        public OcaStatus GetSerialNumber(out OcaString serialNumber) { return Get(d => d.Serial, out serialNumber); }
        public OcaStatus GetUserInventoryCode(out OcaString code) { return Get(d => d.InventoryCode, out code); }
        public OcaStatus GetDeviceRole(out OcaString role) { return Get(d => d.Role, out role); }
        public OcaStatus GetDeviceRevisionID(out OcaString revisionID) { return Get(d => d.RevisionId, out revisionID); }

        /// <summary>Restarts the device.</summary>
        public OcaStatus Reset()
        {
            return Execute(s => { s.Device.Reset(); return OcaStatus.OK; });
        }

        private OcaStatus Get(Func<StandInDevice, string> property, out OcaString value)
        {
            OcaString result = null;
            OcaStatus status = Execute(s => { result = new OcaString(property(s.Device)); return OcaStatus.OK; });
            value = result;
            return status;
        }

        /// <summary>The OCA device state of a device state.</summary>
        public static OcaDeviceState ToOca(DeviceState state)
        {
            switch (state)
            {
                case DeviceState.Operational: return OcaDeviceState.Operational;
                case DeviceState.Updating: return OcaDeviceState.Updating;
                case DeviceState.UpdateFailed: return OcaDeviceState.UpdateFailed;
                case DeviceState.Failsafe: return OcaDeviceState.Initializing;
                case DeviceState.Initializing: return OcaDeviceState.Operational | OcaDeviceState.InitInProgress;
                default: return OcaDeviceState.Error;
            }
        }
    }

    /// <summary>Proxy of the firmware manager (ONo 3).</summary>
    public partial class OcaFirmwareManagerProxy : OcaManagerProxy
    {
        public static readonly OcaONo FirmwareManagerONo = new OcaONo(3);

        public OcaFirmwareManagerProxy(OcaSessionID sessionID) : base(sessionID, FirmwareManagerONo) { }

        public OcaStatus GetComponentVersions(out ReadOnlyCollection<OcaVersion> versions)
        {
            List<OcaVersion> list = null;
            OcaStatus status = Execute(s =>
            {
                list = s.Device.Versions.Select(v => new OcaVersion(v.Major, v.Minor, v.Build, (OcaComponent)v.Component)).ToList();
                return OcaStatus.OK;
            });
            versions = list?.AsReadOnly();
            return status;
        }

        /// <summary>
        /// Starts an active image update of a component; the device goes to Updating (for the host processor it
        /// restarts into its updater, which takes the image over OCP).
        /// </summary>
        public OcaStatus BeginActiveImageUpdate(OcaComponent component)
        {
            return Execute(s =>
            {
                bool started = (ushort)component == StandInDevice.HostProcessorComponent
                    ? s.Device.BeginHostProcessorUpdate()
                    : s.Device.BeginImageUpdate((ushort)component);
                return started ? OcaStatus.OK : OcaStatus.InvalidRequest;
            });
        }

        public OcaBoolean BeginAddImageData(OcaUint32 id, OcaBlob imageData, out OcaUint32 handle, IntPtr context)
        {
            byte[] data = imageData?.Data ?? new byte[0];
            return BeginCommand(s => s.Device.AddImageData((uint)id, data) ? OcaStatus.OK : OcaStatus.InvalidRequest, out handle, context);
        }

        public OcaStatus EndAddImageData(OcaUint32 handle) { return EndCommand(handle); }

        /// <summary>Verifies the received image against verify data holding its CRC (4 bytes, big-endian).</summary>
        public OcaStatus VerifyImage(OcaBlob verifyData)
        {
            byte[] d = verifyData?.Data ?? new byte[0];
            if (d.Length != 4) return OcaStatus.BadFormat;
            uint crc = ((uint)d[0] << 24) | ((uint)d[1] << 16) | ((uint)d[2] << 8) | d[3];
            return Execute(s => s.Device.VerifyImage(crc) ? OcaStatus.OK : OcaStatus.ProcessingFailed);
        }

        /// <summary>Ends the update: the device stores the image, restarts and reports the new version.</summary>
        public OcaBoolean BeginEndActiveImageUpdate(out OcaUint32 handle, IntPtr context)
        {
            return BeginCommand(s => s.Device.EndImageUpdate() ? OcaStatus.OK : OcaStatus.InvalidRequest, out handle, context);
        }

        public OcaStatus EndEndActiveImageUpdate(OcaUint32 handle) { return EndCommand(handle); }

        /// <summary>The device pulls the component image by TFTP from the server address and installs it.</summary>
        public OcaStatus BeginPassiveComponentUpdate(OcaComponent component, OcaNetworkAddress serverAddress, OcaString updateFileName)
        {
            if (serverAddress == null || updateFileName == null) return OcaStatus.BadFormat;
            return Execute(s =>
            {
                if (s.Device.LockedBy != 0 && s.Device.LockedBy != s.ID) return OcaStatus.Locked;
                s.Device.BeginTftpUpdate((ushort)component, serverAddress.NetworkHost, serverAddress.NetworkPort, updateFileName);
                return OcaStatus.OK;
            });
        }

        /// <summary>Puts the device in update mode.</summary>
        public OcaStatus StartUpdateProcess()
        {
            return Execute(s => { s.Device.StartUpdateProcess(); return OcaStatus.OK; });
        }

        /// <summary>Takes the device out of update mode; InvalidRequest if it is not in update mode.</summary>
        public OcaStatus EndUpdateProcess()
        {
            return Execute(s => s.Device.EndUpdateProcess() ? OcaStatus.OK : OcaStatus.InvalidRequest);
        }
    }

    /// <summary>Proxy of the subscription manager (ONo 4).</summary>
    public partial class OcaSubscriptionManagerProxy : OcaManagerProxy
    {
        public static readonly OcaONo SubscriptionManagerONo = new OcaONo(4);

        public OcaSubscriptionManagerProxy(OcaSessionID sessionID) : base(sessionID, SubscriptionManagerONo) { }

        public OcaStatus AddSubscription(OcaEvent ocaEvent, OcaMethod subscriber, OcaBlob context, OcaNotificationDeliveryMode deliveryMode, OcaNetworkAddress destination)
        {
            return Execute(s => OcaSubscriptions.Add(s.ID, ocaEvent, subscriber) ? OcaStatus.OK : OcaStatus.InvalidRequest);
        }

        public OcaStatus RemoveSubscription(OcaEvent ocaEvent, OcaMethod subscriber)
        {
            return Execute(s => OcaSubscriptions.Remove(s.ID, ocaEvent, subscriber) ? OcaStatus.OK : OcaStatus.InvalidRequest);
        }
    }

    /// <summary>Proxy of the network manager (ONo 6).</summary>
    public partial class OcaNetworkManagerProxy : OcaManagerProxy
    {
        public static readonly OcaONo NetworkManagerONo = new OcaONo(6);

        public OcaNetworkManagerProxy(OcaSessionID sessionID) : base(sessionID, NetworkManagerONo) { }

        /// <summary>The device's network objects.</summary>
        public OcaStatus GetNetworks(out ReadOnlyCollection<OcaONo> networks)
        {
            var list = new List<OcaONo>();
            OcaStatus status = Execute(s => { list.Add(new OcaONo(s.Device.NetworkONo)); return OcaStatus.OK; });
            networks = list.AsReadOnly();
            return status;
        }
    }
}
