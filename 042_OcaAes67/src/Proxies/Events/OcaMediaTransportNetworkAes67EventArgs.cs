/*
 * Two property-changed event argument types for an AES67 media transport network: each passes the
 * session, context, emitter object number and change type to the PropertyChangedEventArgs base and
 * adds the changed value.
 */
namespace Oca.Aes67.Proxies.Events
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.EventSubscription;
    using Oca.Occ.DataTypes.Framework;
    using Oca.Occ.DataTypes.Worker;
    using Oca.Occ.Proxies.Events;

    /// <summary>
    /// The send or receive packet times of an AES67 network changed.
    /// </summary>
    public class OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs : PropertyChangedEventArgs
    {
        public OcaMediaTransportNetworkAes67PacketTimesChangedEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo,
            IList<OcaTimeInterval> packetTimes, OcaPropertyChangeType changeType)
            : base(sessionID, context, emitterONo, changeType)
        {
            // The packet times are wrapped in a read-only view over the caller's list, not copied,
            // so later changes to that list show through, and a null list makes the
            // ReadOnlyCollection constructor throw.
            PacketTimes = new ReadOnlyCollection<OcaTimeInterval>(packetTimes);
        }

        public ReadOnlyCollection<OcaTimeInterval> PacketTimes { get; }
    }

    /// <summary>
    /// A time interval of an AES67 network (receive buffer capacity, transmission time variation) changed.
    /// </summary>
    public class OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs : PropertyChangedEventArgs
    {
        public OcaMediaTransportNetworkAes67TimeIntervalChangedEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo,
            OcaTimeInterval timeInterval, OcaPropertyChangeType changeType)
            : base(sessionID, context, emitterONo, changeType)
        {
            // The same type carries either the receive buffer capacity or the transmission time
            // variation, and nothing here records which one changed.
            TimeInterval = timeInterval;
        }

        public OcaTimeInterval TimeInterval { get; }
    }
}
