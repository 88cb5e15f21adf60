/*
 * Turns each native ARNI agent notification into managed event data and raises the matching event
 * with this handler as sender. Native strings go through Text and native context blobs go through
 * NativeModule.ToManagedBlob. Numbers, enums and flags are passed on unchanged. The handlers
 * differ only in which fields they carry.
 */
namespace Ixdalin.Omneo.Events
{
    using Ixdalin.Omneo.DataTypes;

    /// <summary>
    /// The members of OmneoArniAgentEventHandler that no copy holds: the conversion of each native notification
    /// into its event data (046's event args), and the native release.
    /// </summary>
    public partial class OmneoArniAgentEventHandler
    {
        /// <summary>
        /// Disposal flag for this partial class; in the sibling handlers shown here such a flag
        /// makes NativeDispose run once on explicit disposal.
        /// </summary>
        private bool m_bDisposed;

        /// <summary>
        /// Builds a managed OcaString from a native pointer, and falls back to a new empty
        /// OcaString whenever FromNative returns null, so event data built with it never holds a
        /// null string.
        /// </summary>
        private static unsafe Oca.Occ.DataTypes.OcaString Text(global::OcaString* value)
        {
            return Oca.Occ.DataTypes.OcaString.FromNative((System.IntPtr)value) ?? new Oca.Occ.DataTypes.OcaString();
        }

        /// <summary>
        /// The memory utilization arrives as a byte and goes into the event data as is.
        /// </summary>
        internal unsafe void OnMemoryUtilization(ushort sessionID, global::OcaBlob* context, uint emitterONo, byte memoryUtilization)
        {
            raise_MemoryUtilization(this, new OmneoMemoryUtilizationEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo, memoryUtilization));
        }

        /// <summary>
        /// The DNS utilization is a uint, unlike the byte of memory utilization; it is not rescaled
        /// either.
        /// </summary>
        internal unsafe void OnDnsUtilization(ushort sessionID, global::OcaBlob* context, uint emitterONo, uint dnsUtilization)
        {
            raise_DnsUtilization(this, new OmneoDnsUtilizationEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo, dnsUtilization));
        }

        /// <summary>
        /// The four strings are converted and passed in the order nodeName, dnsServer, dnsZone,
        /// ipAddress, which is the order the event-args constructor takes, so swapping two would
        /// mislabel them.
        /// </summary>
        internal unsafe void OnNodeNameInformationChanged(ushort sessionID, global::OcaBlob* context, uint emitterONo, global::OcaString* nodeName, global::OcaString* dnsServer, global::OcaString* dnsZone, global::OcaString* ipAddress)
        {
            raise_NodeNameInformationChanged(this, new OmneoNodeNameInformationChangedEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo, Text(nodeName), Text(dnsServer), Text(dnsZone), Text(ipAddress)));
        }

        /// <summary>
        /// The deviceType enum passes through untouched, while the five strings each go through
        /// Text in the constructor's own order.
        /// </summary>
        internal unsafe void OnDomainNameInformationChanged(ushort sessionID, global::OcaBlob* context, uint emitterONo, OmneoArniDeviceType deviceType, global::OcaString* nodeName, global::OcaString* subDomainName, global::OcaString* dnsServer, global::OcaString* ipAddress, global::OcaString* subnetMask)
        {
            raise_DomainNameInformationChanged(this, new OmneoDomainNameInformationChangedEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo, deviceType, Text(nodeName), Text(subDomainName), Text(dnsServer), Text(ipAddress), Text(subnetMask)));
        }

        /// <summary>
        /// The unicast device count and both port states pass straight into the event data.
        /// </summary>
        internal unsafe void OnPtpInformationChanged(ushort sessionID, global::OcaBlob* context, uint emitterONo, byte numberOfUnicastDevices, OmneoArniPortState unicastPortState, OmneoArniPortState multicastPortState)
        {
            raise_PtpInformationChanged(this, new OmneoPtpInformationChangedEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo, numberOfUnicastDevices, unicastPortState, multicastPortState));
        }

        /// <summary>
        /// The three running and enabled flags are forwarded without change.
        /// </summary>
        internal unsafe void OnDnsInformationChanged(ushort sessionID, global::OcaBlob* context, uint emitterONo, bool enabled, bool namedRunning, bool dnsextdRunning)
        {
            raise_DnsInformationChanged(this, new OmneoDnsInformationChangedEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo, enabled, namedRunning, dnsextdRunning));
        }

        /// <summary>
        /// Releases the native part of the handler; this handler holds none.
        /// </summary>
        private void NativeDispose()
        {
        }
    }
}
