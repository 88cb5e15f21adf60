/*
 * Defines event argument classes that add an Omneo payload to the common OcaEventArgs fields:
 * session ID, context blob and emitter object number. Each class receives its payload through an
 * internal constructor, keeps it in readonly fields and exposes it through get-only properties. As
 * a result an instance cannot change after it is built, and only code in this assembly can create
 * one. Payloads include utilization figures, node and domain naming strings, port states with a
 * device count, and three DNS flags.
 */
namespace Ixdalin.Omneo.Events
{
    using Ixdalin.Omneo.DataTypes;
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Framework;
    using Oca.Occ.Proxies.Events;

    /// <summary>
    /// Carries one memory utilization value as an OcaUint8, so it ranges from 0 to 255; the code
    /// sets no unit.
    /// </summary>
    public class OmneoMemoryUtilizationEventArgs : OcaEventArgs
    {
        private readonly OcaUint8 m_memoryUtilization;

        public OcaUint8 MemoryUtilization
        {
            get
            {
                return m_memoryUtilization;
            }
        }

        internal OmneoMemoryUtilizationEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo, OcaUint8 memoryUtilization) : base(sessionID, context, emitterONo)
        {
            m_memoryUtilization = memoryUtilization;
        }
    }

    /// <summary>
    /// Carries one DNS utilization value as an OcaUint32 next to the base event fields.
    /// </summary>
    public class OmneoDnsUtilizationEventArgs : OcaEventArgs
    {
        private readonly OcaUint32 m_dnsUtilization;

        public OcaUint32 DnsUtilization
        {
            get
            {
                return m_dnsUtilization;
            }
        }

        internal OmneoDnsUtilizationEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo, OcaUint32 dnsUtilization) : base(sessionID, context, emitterONo)
        {
            m_dnsUtilization = dnsUtilization;
        }
    }

    /// <summary>
    /// Groups four strings that arrive together in one notification: node name, DNS server, DNS
    /// zone and IP address.
    /// </summary>
    public class OmneoNodeNameInformationChangedEventArgs : OcaEventArgs
    {
        private readonly OcaString m_nodeName;

        private readonly OcaString m_dnsServer;

        private readonly OcaString m_dnsZone;

        private readonly OcaString m_ipAddress;

        public OcaString NodeName
        {
            get
            {
                return m_nodeName;
            }
        }

        public OcaString DnsServer
        {
            get
            {
                return m_dnsServer;
            }
        }

        public OcaString DnsZone
        {
            get
            {
                return m_dnsZone;
            }
        }

        public OcaString IpAddress
        {
            get
            {
                return m_ipAddress;
            }
        }

        /// <summary>
        /// Stores the strings as given with no null checks, so any property returns null if the
        /// caller passed null.
        /// </summary>
        internal OmneoNodeNameInformationChangedEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo, OcaString nodeName, OcaString dnsServer, OcaString dnsZone, OcaString ipAddress) : base(sessionID, context, emitterONo)
        {
            m_nodeName = nodeName;
            m_dnsServer = dnsServer;
            m_dnsZone = dnsZone;
            m_ipAddress = ipAddress;
        }
    }

    /// <summary>
    /// Like the node name event but adds a device type and a subnet mask, and has a subdomain name
    /// where that event has a DNS zone.
    /// </summary>
    public class OmneoDomainNameInformationChangedEventArgs : OcaEventArgs
    {
        private readonly OmneoArniDeviceType m_deviceType;

        private readonly OcaString m_nodeName;

        private readonly OcaString m_subDomainName;

        private readonly OcaString m_dnsServer;

        private readonly OcaString m_ipAddress;

        private readonly OcaString m_subnetMask;

        public OmneoArniDeviceType DeviceType
        {
            get
            {
                return m_deviceType;
            }
        }

        public OcaString NodeName
        {
            get
            {
                return m_nodeName;
            }
        }

        public OcaString SubDomainName
        {
            get
            {
                return m_subDomainName;
            }
        }

        public OcaString DnsServer
        {
            get
            {
                return m_dnsServer;
            }
        }

        public OcaString IpAddress
        {
            get
            {
                return m_ipAddress;
            }
        }

        public OcaString SubnetMask
        {
            get
            {
                return m_subnetMask;
            }
        }

        /// <summary>
        /// Assigns each argument to its field in parameter order and validates none of them.
        /// </summary>
        internal OmneoDomainNameInformationChangedEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo, OmneoArniDeviceType deviceType, OcaString nodeName, OcaString subDomainName, OcaString dnsServer, OcaString ipAddress, OcaString subnetMask) : base(sessionID, context, emitterONo)
        {
            m_deviceType = deviceType;
            m_nodeName = nodeName;
            m_subDomainName = subDomainName;
            m_dnsServer = dnsServer;
            m_ipAddress = ipAddress;
            m_subnetMask = subnetMask;
        }
    }

    /// <summary>
    /// The unicast device count is an OcaUint8, so it ranges from 0 to 255; it travels with the
    /// separate unicast and multicast port states.
    /// </summary>
    public class OmneoPtpInformationChangedEventArgs : OcaEventArgs
    {
        private readonly OcaUint8 m_numberOfUnicastDevices;

        private readonly OmneoArniPortState m_unicastPortState;

        private readonly OmneoArniPortState m_multicastPortState;

        public OcaUint8 NumberOfUnicastDevices
        {
            get
            {
                return m_numberOfUnicastDevices;
            }
        }

        public OmneoArniPortState UnicastPortState
        {
            get
            {
                return m_unicastPortState;
            }
        }

        public OmneoArniPortState MulticastPortState
        {
            get
            {
                return m_multicastPortState;
            }
        }

        internal OmneoPtpInformationChangedEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo, OcaUint8 numberOfUnicastDevices, OmneoArniPortState unicastPortState, OmneoArniPortState multicastPortState) : base(sessionID, context, emitterONo)
        {
            m_numberOfUnicastDevices = numberOfUnicastDevices;
            m_unicastPortState = unicastPortState;
            m_multicastPortState = multicastPortState;
        }
    }

    /// <summary>
    /// Holds three OcaBoolean flags; the constructor fills DnsServerEnabled from its parameter
    /// named enabled.
    /// </summary>
    public class OmneoDnsInformationChangedEventArgs : OcaEventArgs
    {
        private readonly OcaBoolean m_dnsServerEnabled;

        private readonly OcaBoolean m_namedRunning;

        private readonly OcaBoolean m_dnsextdRunning;

        public OcaBoolean DnsServerEnabled
        {
            get
            {
                return m_dnsServerEnabled;
            }
        }

        public OcaBoolean NamedRunning
        {
            get
            {
                return m_namedRunning;
            }
        }

        public OcaBoolean DnsextdRunning
        {
            get
            {
                return m_dnsextdRunning;
            }
        }

        /// <summary>
        /// As in the other classes, the values are stored unchecked and cannot change afterwards.
        /// </summary>
        internal OmneoDnsInformationChangedEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo, OcaBoolean enabled, OcaBoolean namedRunning, OcaBoolean dnsextdRunning) : base(sessionID, context, emitterONo)
        {
            m_dnsServerEnabled = enabled;
            m_namedRunning = namedRunning;
            m_dnsextdRunning = dnsextdRunning;
        }
    }
}
