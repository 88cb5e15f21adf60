/*
 * Wraps the native ARNI agent as one process-wide OCA agent that Instance creates lazily under a
 * lock. Each configuration call rejects null string arguments and calls the matching
 * UnsafeNativeMethods entry point with the native pointer. It then keeps the arguments and the
 * agent reachable until that call returns and maps the native OmneoOcp1Status to OcaStatus.
 * Explicit disposal clears the singleton and calls the native destructor, and finalization calls
 * only the destructor.
 */
using Ixdalin.Omneo.DataTypes;
using Oca.Occ.ControlClasses.Agents;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Ixdalin.Omneo
{
    using OcaString = Oca.Occ.DataTypes.OcaString;
    public partial class OmneoArniAgent : OcaAgent, IDisposable
    {
        /// <summary>
        /// GC.KeepAlive after the call keeps this object reachable, so its finalizer can't run the
        /// native destructor while native code still works through Native.
        /// </summary>
        public unsafe OcaBoolean Initialize()
        {
            bool result = UnsafeNativeMethods.OmneoArniAgent_Initialize(Native);
            GC.KeepAlive(this);
            return (OcaBoolean) result;
        }
        /// <summary>
        /// Returns the native boolean result as OcaBoolean, with the same keep-alive as Initialize.
        /// </summary>
        public unsafe OcaBoolean Shutdown()
        {
            bool result = UnsafeNativeMethods.OmneoArniAgent_Shutdown(Native);
            GC.KeepAlive(this);
            return (OcaBoolean) result;
        }
        /// <summary>
        /// The agent's fixed object number, read from a native constant.
        /// </summary>
        public static OcaONo ObjectNumber
        {
            get { return (OcaONo) UnsafeNativeMethods.OmneoArniAgentID; }
        }
        /// <summary>
        /// Static listen ports come from native constants and need no agent instance.
        /// </summary>
        public static OcaUint16 ArniDeviceInsecureListenPort
        {
            get { return (OcaUint16) UnsafeNativeMethods.OmneoArniAgentArniDevicePortInsecure; }
        }
        public static OcaUint16 ArniDeviceSecureListenPort
        {
            get { return (OcaUint16) UnsafeNativeMethods.OmneoArniAgentArniDevicePortSecure; }
        }
        /// <summary>
        /// The lock makes concurrent first reads create a single agent. Because the constructor is
        /// protected, outside code reaches the agent only through this property.
        /// </summary>
        public static OmneoArniAgent Instance
        {
            get
            {
                lock (s_singletonLock)
                {
                    if (null == s_singleton)
                        s_singleton = new OmneoArniAgent();
                    return s_singleton;
                }
            }
        }
        /// <summary>
        /// explicitInvocation is true from Dispose() and false from the finalizer. Only the
        /// explicit path clears the singleton and sets m_bDisposed.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose(
            [MarshalAs(UnmanagedType.U1)] bool explicitInvocation)
        {
            if(explicitInvocation)
            {
                disposeExplicitly();
            }
            else
            {
                disposeUnmanagedResources();
            }
        }
        /// <summary>
        /// SuppressFinalize after the explicit path keeps the finalizer from calling the native
        /// destructor again.
        /// </summary>
        public sealed override void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        ~OmneoArniAgent()
        {
            Dispose(false);
        }

        /// <summary>
        /// Every string argument is required. A null throws ArgumentNullException before the native
        /// call, so no partial configuration is sent. deviceType is an enum and has no null check.
        /// </summary>
        public unsafe OcaStatus ConfigureGeneral(
            OmneoArniDeviceType deviceType, OcaString deviceName,
            OcaString ipAddress, OcaString subNetMask, OcaString defaultGateway,
            OcaString primaryDnsServer, OcaString secondaryDnsServer, OcaString dnsDomainName)
        {
            if (deviceName == null)
                throw new System.ArgumentNullException("deviceName");
            if (ipAddress == null)
                throw new System.ArgumentNullException("ipAddress");
            if (subNetMask == null)
                throw new System.ArgumentNullException("subNetMask");
            if (defaultGateway == null)
                throw new System.ArgumentNullException("defaultGateway");
            if (primaryDnsServer == null)
                throw new System.ArgumentNullException("primaryDnsServer");
            if (secondaryDnsServer == null)
                throw new System.ArgumentNullException("secondaryDnsServer");
            if (dnsDomainName == null)
                throw new System.ArgumentNullException("dnsDomainName");
            OmneoOcp1Status result = UnsafeNativeMethods.OmneoArniAgent_ConfigureGeneral(Native,
                deviceType, deviceName, ipAddress, subNetMask, defaultGateway,
                primaryDnsServer, secondaryDnsServer, dnsDomainName);
            // One KeepAlive per reference argument holds each string reachable until the native
            // call has returned. A new string parameter needs its own KeepAlive.
            GC.KeepAlive(deviceName);
            GC.KeepAlive(ipAddress);
            GC.KeepAlive(subNetMask);
            GC.KeepAlive(defaultGateway);
            GC.KeepAlive(primaryDnsServer);
            GC.KeepAlive(secondaryDnsServer);
            GC.KeepAlive(dnsDomainName);
            GC.KeepAlive(this);
            // The status goes through int and then byte to OcaStatus. In the default unchecked
            // context only the low 8 bits remain, so a value of 258 would become 2.
            return (OcaStatus)(byte)(int) result;
        }
        /// <summary>
        /// enable is cast to bool for the native call, and all seven strings must be non-null.
        /// </summary>
        public unsafe OcaStatus ConfigureDhcp(OcaBoolean enable, OcaString peerAddress,
            OcaString dhcpSubnet, OcaString subNetMask, OcaString dnsServer, OcaString defaultGateway,
            OcaString rangeStart, OcaString rangeEnd)
        {
            if (peerAddress == null)
                throw new System.ArgumentNullException("peerAddress");
            if (dhcpSubnet == null)
                throw new System.ArgumentNullException("dhcpSubnet");
            if (subNetMask == null)
                throw new System.ArgumentNullException("subNetMask");
            if (dnsServer == null)
                throw new System.ArgumentNullException("dnsServer");
            if (defaultGateway == null)
                throw new System.ArgumentNullException("defaultGateway");
            if (rangeStart == null)
                throw new System.ArgumentNullException("rangeStart");
            if (rangeEnd == null)
                throw new System.ArgumentNullException("rangeEnd");
            OmneoOcp1Status result =
                UnsafeNativeMethods.OmneoArniAgent_ConfigureDhcp(Native,
                (bool) enable, peerAddress, dhcpSubnet,
                subNetMask, dnsServer, defaultGateway, rangeStart, rangeEnd);
            GC.KeepAlive(peerAddress);
            GC.KeepAlive(dhcpSubnet);
            GC.KeepAlive(subNetMask);
            GC.KeepAlive(dnsServer);
            GC.KeepAlive(defaultGateway);
            GC.KeepAlive(rangeStart);
            GC.KeepAlive(rangeEnd);
            GC.KeepAlive(this);
            return (OcaStatus)(byte)(int) result;
        }
        /// <summary>
        /// There are no reference arguments, so only this is kept alive. version and repetitionRate
        /// are passed as UInt16.
        /// </summary>
        public unsafe OcaStatus ConfigureIgmp(OcaBoolean state, OcaUint16 version,
            OcaUint16 repetitionRate)
        {
            OmneoOcp1Status result =
                UnsafeNativeMethods.OmneoArniAgent_ConfigureIgmp(Native,
                (bool) state, (UInt16) version, (UInt16) repetitionRate);
            GC.KeepAlive(this);
            return (OcaStatus)(byte)(int) result;
        }
        /// <summary>
        /// redundant becomes a bool, and the five strings are checked for null in parameter order.
        /// </summary>
        public unsafe OcaStatus ConfigureDns(OcaBoolean redundant,
            OcaString dnsDomainName, OcaString subnet, OcaString netmask,
            OcaString peerAddress, OcaString parentAddress)
        {
            if (dnsDomainName == null)
                throw new System.ArgumentNullException("dnsDomainName");
            if (subnet == null)
                throw new System.ArgumentNullException("subnet");
            if (netmask == null)
                throw new System.ArgumentNullException("netmask");
            if (peerAddress == null)
                throw new System.ArgumentNullException("peerAddress");
            if (parentAddress == null)
                throw new System.ArgumentNullException("parentAddress");
            OmneoOcp1Status result = UnsafeNativeMethods.OmneoArniAgent_ConfigureDns(Native,
                (bool) redundant, dnsDomainName, subnet, netmask,
                peerAddress, parentAddress);
            GC.KeepAlive(dnsDomainName);
            GC.KeepAlive(subnet);
            GC.KeepAlive(netmask);
            GC.KeepAlive(peerAddress);
            GC.KeepAlive(parentAddress);
            GC.KeepAlive(this);
            return (OcaStatus)(byte)(int) result;
        }
        /// <summary>
        /// Only sharedIpAddress needs a null check and a keep-alive. virtualHostId is passed as
        /// UInt16.
        /// </summary>
        public unsafe OcaStatus ConfigureCarp(OcaBoolean enabled,
            OcaUint16 virtualHostId, OcaString sharedIpAddress)
        {
            if (sharedIpAddress == null)
                throw new System.ArgumentNullException("sharedIpAddress");
            OmneoOcp1Status result = UnsafeNativeMethods.OmneoArniAgent_ConfigureCarp(Native, (bool) enabled,
                (UInt16) virtualHostId, sharedIpAddress);
            GC.KeepAlive(sharedIpAddress);
            GC.KeepAlive(this);
            return (OcaStatus)(byte)(int) result;
        }
        /// <summary>
        /// Takes no arguments and maps the native status the same way as the configuration calls.
        /// </summary>
        public unsafe OcaStatus ResetToDefault()
        {
            OmneoOcp1Status result = UnsafeNativeMethods.OmneoArniAgent_ResetToDefault(Native);
            GC.KeepAlive(this);
            return (OcaStatus)(byte)(int) result;
        }
        /// <summary>
        /// Both strings are required, and passwordHash is handed to native code as given.
        /// </summary>
        public unsafe OcaStatus ConfigureDiagnosticsView(
            OcaBoolean enable, OcaString userName, OcaString passwordHash)
        {
            if (userName == null)
                throw new System.ArgumentNullException("userName");
            if (passwordHash == null)
                throw new System.ArgumentNullException("passwordHash");
            OmneoOcp1Status result =
                UnsafeNativeMethods.OmneoArniAgent_ConfigureDiagnosticsView(
                Native, (bool)
                enable, userName, passwordHash);
            GC.KeepAlive(userName);
            GC.KeepAlive(passwordHash);
            GC.KeepAlive(this);
            return (OcaStatus)(byte)(int) result;
        }
        /// <summary>
        /// m_bDisposed starts false, so the first explicit Dispose still clears the singleton and
        /// calls the destructor.
        /// </summary>
        protected OmneoArniAgent()
        {
            m_bDisposed = false;
        }
        /// <summary>
        /// Clearing s_singleton lets a later Instance read build a new agent instead of returning
        /// this disposed one. The flag turns any repeat call into a no-op.
        /// </summary>
        private void disposeExplicitly()
        {
            if(!m_bDisposed)
            {
                s_singleton = null;
                disposeUnmanagedResources();
            }
            m_bDisposed = true;
        }
        /// <summary>
        /// The native destructor entry point takes no pointer to this agent.
        /// </summary>
        private void disposeUnmanagedResources()
        {
            UnsafeNativeMethods.OmneoArniAgent_dtor();
        }
        /// <summary>
        /// No agent exists until Instance is first read.
        /// </summary>
        static OmneoArniAgent()
        {
            s_singleton = null;
        }
    }
}
