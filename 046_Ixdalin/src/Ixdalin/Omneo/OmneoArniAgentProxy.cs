/*
 * Sends ARNI configuration commands to a remote agent over the OCA session held by the base
 * OcaAgentProxy. Each Configure method checks its string arguments for null, narrows the session
 * ID to ushort, passes each OcaString as its native pointer from op_Implicit, and calls the
 * matching native function. The native status is narrowed to a byte and cast back to OcaStatus.
 * Every Configure method is paired with an End method that takes an OcaUint32 handle and passes
 * it, with the session ID, to its own native function. Arguments that are cast to bool, ushort or
 * a native enum are neither null-checked nor kept alive.
 */
namespace Ixdalin.Omneo
{
    using Ixdalin.Omneo.DataTypes;
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Framework;
    using Oca.Occ.Proxies.Agents;
    using System;

    public class OmneoArniAgentProxy : OcaAgentProxy
    {
        /// <summary>
        /// Binds the proxy to one session and one target object number; every call below passes
        /// only the session ID from the base class.
        /// </summary>
        public OmneoArniAgentProxy(OcaSessionID sessionID, OcaONo targetONo)
            : base(sessionID, targetONo)
        {
        }

        /// <summary>
        /// Returns the native call's status as an OcaStatus. deviceType is cast, not checked, and
        /// each string is checked in parameter order, so the first null one throws
        /// ArgumentNullException before anything is sent.
        /// </summary>
        public unsafe OcaStatus ConfigureGeneral(OmneoArniDeviceType deviceType, OcaString deviceName, OcaString ipAddress, OcaString subNetMask, OcaString defaultGateway, OcaString primaryDnsServer, OcaString secondaryDnsServer, OcaString dnsDomainName)
        {
            global::Natives.OcaStatus marshalReturn;
            
            if (null == (object) deviceName)
            {
                throw new ArgumentNullException("deviceName");
            }
            if (null == (object) ipAddress)
            {
                throw new ArgumentNullException("ipAddress");
            }
            if (null == (object) subNetMask)
            {
                throw new ArgumentNullException("subNetMask");
            }
            if (null == (object) defaultGateway)
            {
                throw new ArgumentNullException("defaultGateway");
            }
            if (null == (object) primaryDnsServer)
            {
                throw new ArgumentNullException("primaryDnsServer");
            }
            if (null == (object) secondaryDnsServer)
            {
                throw new ArgumentNullException("secondaryDnsServer");
            }
            if (null == (object) dnsDomainName)
            {
                throw new ArgumentNullException("dnsDomainName");
            }
            
            // Each string is passed as its native OcaString pointer, so the managed wrappers must
            // stay alive until this call returns.
            marshalReturn = NativeMethods.ArniConfigureGeneral(((ushort) base.SessionID), (global::Natives.OmneoArniDeviceType) deviceType, (global::OcaString*) deviceName.op_Implicit(), (global::OcaString*) ipAddress.op_Implicit(), (global::OcaString*) subNetMask.op_Implicit(), (global::OcaString*) defaultGateway.op_Implicit(), (global::OcaString*) primaryDnsServer.op_Implicit(), (global::OcaString*) secondaryDnsServer.op_Implicit(), (global::OcaString*) dnsDomainName.op_Implicit());
            // These keep-alive calls come after the native call, which stops the collector from
            // reclaiming a wrapper while native code still reads its string.
            GC.KeepAlive(deviceName);
            GC.KeepAlive(ipAddress);
            GC.KeepAlive(subNetMask);
            GC.KeepAlive(defaultGateway);
            GC.KeepAlive(primaryDnsServer);
            GC.KeepAlive(secondaryDnsServer);
            GC.KeepAlive(dnsDomainName);
            // The native enum is narrowed to a byte first, and that byte becomes the managed
            // OcaStatus.
            return (OcaStatus) ((byte) marshalReturn);
        }

        /// <summary>
        /// The handle goes to native code unchanged as a uint; this method does no local
        /// validation.
        /// </summary>
        public OcaStatus EndConfigureGeneral(OcaUint32 handle)
        {
            return (OcaStatus) ((byte) NativeMethods.ArniEndConfigureGeneral(((ushort) base.SessionID), ((uint) handle)));             
        }

        /// <summary>
        /// enable is passed by value as bool, and all seven strings must be non-null even when
        /// enable is false.
        /// </summary>
        public unsafe OcaStatus ConfigureDhcp(OcaBoolean enable, OcaString peerAddress, OcaString dhcpSubnet, OcaString subNetMask, OcaString dnsServer, OcaString defaultGateway, OcaString rangeStart, OcaString rangeEnd)
        {
            global::Natives.OcaStatus marshalReturn;
            
            if (null == (object) peerAddress)
            {
                throw new ArgumentNullException("peerAddress");
            }
            if (null == (object) dhcpSubnet)
            {
                throw new ArgumentNullException("dhcpSubnet");
            }
            if (null == (object) subNetMask)
            {
                throw new ArgumentNullException("subNetMask");
            }
            if (null == (object) dnsServer)
            {
                throw new ArgumentNullException("dnsServer");
            }
            if (null == (object) defaultGateway)
            {
                throw new ArgumentNullException("defaultGateway");
            }
            if (null == (object) rangeStart)
            {
                throw new ArgumentNullException("rangeStart");
            }
            if (null == (object) rangeEnd)
            {
                throw new ArgumentNullException("rangeEnd");
            }
            
            marshalReturn = NativeMethods.ArniConfigureDhcp(((ushort) base.SessionID), ((bool) enable), (global::OcaString*) peerAddress.op_Implicit(), (global::OcaString*) dhcpSubnet.op_Implicit(), (global::OcaString*) subNetMask.op_Implicit(), (global::OcaString*) dnsServer.op_Implicit(), (global::OcaString*) defaultGateway.op_Implicit(), (global::OcaString*) rangeStart.op_Implicit(), (global::OcaString*) rangeEnd.op_Implicit());
            GC.KeepAlive(peerAddress);
            GC.KeepAlive(dhcpSubnet);
            GC.KeepAlive(subNetMask);
            GC.KeepAlive(dnsServer);
            GC.KeepAlive(defaultGateway);
            GC.KeepAlive(rangeStart);
            GC.KeepAlive(rangeEnd);
            return (OcaStatus) ((byte) marshalReturn);
        }

        /// <summary>
        /// Like each End method here, returns only the native status for the given handle.
        /// </summary>
        public OcaStatus EndConfigureDhcp(OcaUint32 handle)
        {
            return (OcaStatus) ((byte) NativeMethods.ArniEndConfigureDhcp(((ushort) base.SessionID), ((uint) handle)));             
        }

        /// <summary>
        /// Takes only value arguments, so there are no null checks or keep-alive calls: state
        /// becomes bool, and version and repetitionRate become ushort.
        /// </summary>
        public OcaStatus ConfigureIgmp(OcaBoolean state, OcaUint16 version, OcaUint16 repetitionRate)
        {
            return (OcaStatus) ((byte) NativeMethods.ArniConfigureIgmp(((ushort) base.SessionID), ((bool) state), ((ushort) version), ((ushort) repetitionRate)));             
        }

        public OcaStatus EndConfigureIgmp(OcaUint32 handle)
        {
            return (OcaStatus) ((byte) NativeMethods.ArniEndConfigureIgmp(((ushort) base.SessionID), ((uint) handle)));             
        }

        /// <summary>
        /// redundant is passed as bool; all five strings are required and are checked in parameter
        /// order.
        /// </summary>
        public unsafe OcaStatus ConfigureDns(OcaBoolean redundant, OcaString dnsDomainName, OcaString subnet, OcaString netmask, OcaString peerAddress, OcaString parentAddress)
        {
            global::Natives.OcaStatus marshalReturn;
            
            if (null == (object) dnsDomainName)
            {
                throw new ArgumentNullException("dnsDomainName");
            }
            if (null == (object) subnet)
            {
                throw new ArgumentNullException("subnet");
            }
            if (null == (object) netmask)
            {
                throw new ArgumentNullException("netmask");
            }
            if (null == (object) peerAddress)
            {
                throw new ArgumentNullException("peerAddress");
            }
            if (null == (object) parentAddress)
            {
                throw new ArgumentNullException("parentAddress");
            }
            
            marshalReturn = NativeMethods.ArniConfigureDns(((ushort) base.SessionID), ((bool) redundant), (global::OcaString*) dnsDomainName.op_Implicit(), (global::OcaString*) subnet.op_Implicit(), (global::OcaString*) netmask.op_Implicit(), (global::OcaString*) peerAddress.op_Implicit(), (global::OcaString*) parentAddress.op_Implicit());
            GC.KeepAlive(dnsDomainName);
            GC.KeepAlive(subnet);
            GC.KeepAlive(netmask);
            GC.KeepAlive(peerAddress);
            GC.KeepAlive(parentAddress);
            return (OcaStatus) ((byte) marshalReturn);
        }

        public OcaStatus EndConfigureDns(OcaUint32 handle)
        {
            return (OcaStatus) ((byte) NativeMethods.ArniEndConfigureDns(((ushort) base.SessionID), ((uint) handle)));             
        }

        /// <summary>
        /// sharedIpAddress is the only reference argument; enabled and virtualHostId are cast to
        /// bool and ushort.
        /// </summary>
        public unsafe OcaStatus ConfigureCarp(OcaBoolean enabled, OcaUint16 virtualHostId, OcaString sharedIpAddress)
        {
            global::Natives.OcaStatus marshalReturn;
            
            if (null == (object) sharedIpAddress)
            {
                throw new ArgumentNullException("sharedIpAddress");
            }
            
            marshalReturn = NativeMethods.ArniConfigureCarp(((ushort) base.SessionID), ((bool) enabled), ((ushort) virtualHostId), (global::OcaString*) sharedIpAddress.op_Implicit());
            GC.KeepAlive(sharedIpAddress);
            return (OcaStatus) ((byte) marshalReturn);
        }

        public OcaStatus EndConfigureCarp(OcaUint32 handle)
        {
            return (OcaStatus) ((byte) NativeMethods.ArniEndConfigureCarp(((ushort) base.SessionID), ((uint) handle)));             
        }

        /// <summary>
        /// Sends nothing but the session ID; its End counterpart takes a handle like the others.
        /// </summary>
        public OcaStatus ResetToDefault()
        {
            return (OcaStatus) ((byte) NativeMethods.ArniResetToDefault(((ushort) base.SessionID)));             
        }

        public OcaStatus EndResetToDefault(OcaUint32 handle)
        {
            return (OcaStatus) ((byte) NativeMethods.ArniEndResetToDefault(((ushort) base.SessionID), ((uint) handle)));             
        }

        /// <summary>
        /// userName and passwordHash are both required even when bEnable is false; the hash string
        /// is passed as given, and no hashing happens here.
        /// </summary>
        public unsafe OcaStatus ConfigureDiagnosticsView(OcaBoolean bEnable, OcaString userName, OcaString passwordHash)
        {
            global::Natives.OcaStatus marshalReturn;
            
            if (null == (object) userName)
            {
                throw new ArgumentNullException("userName");
            }
            if (null == (object) passwordHash)
            {
                throw new ArgumentNullException("passwordHash");
            }
            
            marshalReturn = NativeMethods.ArniConfigureDiagnosticsView(((ushort) base.SessionID), ((bool) bEnable), (global::OcaString*) userName.op_Implicit(), (global::OcaString*) passwordHash.op_Implicit());
            GC.KeepAlive(userName);
            GC.KeepAlive(passwordHash);
            return (OcaStatus) ((byte) marshalReturn);
        }

        public OcaStatus EndConfigureDiagnosticsView(OcaUint32 handle)
        {
            return (OcaStatus) ((byte) NativeMethods.ArniEndConfigureDiagnosticsView(((ushort) base.SessionID), ((uint) handle)));             
        }
    }
}
