// Stand-in for the outside OCA controller library (Oca.Occ.DataTypes.EventSubscription and the device side of
// OcaSubscriptionManager): method and event ids, subscriptions, and the delivery of a device's notifications to
// the local event handler objects (OcaBlock.RootBlock) the subscriptions name.
using System;
using System.Collections.Generic;
using System.Linq;
using Oca.Occ.ControlClasses.Agents;
using Oca.Occ.ControlClasses.Workers.BlockMatrix;
using Oca.Occ.DataTypes.Framework;

namespace Oca.Occ.DataTypes.Framework
{
    public partial struct OcaMethodID : IEquatable<OcaMethodID>
    {
        public OcaMethodID(ushort defLevel, ushort methodIndex) { DefLevel = defLevel; MethodIndex = methodIndex; }
        public ushort DefLevel { get; }
        public ushort MethodIndex { get; }
        public bool Equals(OcaMethodID other) => DefLevel == other.DefLevel && MethodIndex == other.MethodIndex;
        public override bool Equals(object obj) => obj is OcaMethodID o && Equals(o);
        public override int GetHashCode() => (DefLevel << 16) | MethodIndex;
    }

    public partial struct OcaEventID : IEquatable<OcaEventID>
    {
        public OcaEventID(ushort defLevel, ushort eventIndex) { DefLevel = defLevel; EventIndex = eventIndex; }
        public ushort DefLevel { get; }
        public ushort EventIndex { get; }
        public bool Equals(OcaEventID other) => DefLevel == other.DefLevel && EventIndex == other.EventIndex;
        public override bool Equals(object obj) => obj is OcaEventID o && Equals(o);
        public override int GetHashCode() => (DefLevel << 16) | EventIndex;
    }
}

namespace Oca.Occ.DataTypes.EventSubscription
{
    public enum OcaNotificationDeliveryMode
    {
        Reliable = 1,
        Normal = Reliable,
        Fast = 2,
    }

    public enum OcaPropertyChangeType
    {
        CurrentChanged = 1,
        MinChanged = 2,
        MaxChanged = 3,
        ItemAdded = 4,
        ItemChanged = 5,
        ItemDeleted = 6,
    }

    /// <summary>The method of a (local) object that receives notifications.</summary>
    public partial class OcaMethod : IEquatable<OcaMethod>
    {
        public OcaMethod(OcaONo objectNumber, OcaMethodID methodID) { ONo = objectNumber; MethodID = methodID; }
        public OcaONo ONo { get; }
        public OcaMethodID MethodID { get; }
        public bool Equals(OcaMethod other) => other != null && ONo.Equals(other.ONo) && MethodID.Equals(other.MethodID);
        public override bool Equals(object obj) => Equals(obj as OcaMethod);
        public override int GetHashCode() => ONo.GetHashCode() ^ MethodID.GetHashCode();
    }

    /// <summary>An event of a (remote) object.</summary>
    public partial class OcaEvent : IEquatable<OcaEvent>
    {
        public OcaEvent(OcaONo emitterONo, OcaEventID eventID) { EmitterONo = emitterONo; EventID = eventID; }
        public OcaONo EmitterONo { get; }
        public OcaEventID EventID { get; }
        public bool Equals(OcaEvent other) => other != null && EmitterONo.Equals(other.EmitterONo) && EventID.Equals(other.EventID);
        public override bool Equals(object obj) => Equals(obj as OcaEvent);
        public override int GetHashCode() => EmitterONo.GetHashCode() ^ EventID.GetHashCode();
    }

    /// <summary>The subscriptions of all sessions, and the delivery of notifications to their subscribers.</summary>
    public static class OcaSubscriptions
    {
        private sealed class Entry
        {
            public OcaSessionID Session;
            public OcaEvent Event;
            public OcaMethod Method;
        }

        private static readonly List<Entry> s_entries = new List<Entry>();

        public static bool Add(OcaSessionID session, OcaEvent ocaEvent, OcaMethod method)
        {
            lock (s_entries)
            {
                if (s_entries.Any(e => e.Session == session && e.Event.Equals(ocaEvent) && e.Method.Equals(method))) return false;
                s_entries.Add(new Entry { Session = session, Event = ocaEvent, Method = method });
                return true;
            }
        }

        public static bool Remove(OcaSessionID session, OcaEvent ocaEvent, OcaMethod method)
        {
            lock (s_entries) return s_entries.RemoveAll(e => e.Session == session && e.Event.Equals(ocaEvent) && e.Method.Equals(method)) > 0;
        }

        public static void RemoveSession(OcaSessionID session)
        {
            lock (s_entries) s_entries.RemoveAll(e => e.Session == session);
        }

        /// <summary>Delivers an event of the session's device to each subscribed local event handler's OnEvent.</summary>
        public static int Notify(OcaSessionID session, OcaEvent ocaEvent, object eventData)
        {
            List<Entry> targets;
            lock (s_entries) targets = s_entries.Where(e => e.Session == session && e.Event.Equals(ocaEvent)).ToList();
            int delivered = 0;
            foreach (Entry t in targets)
            {
                var handler = OcaBlock.RootBlock.FindObject(t.Method.ONo) as OcaEventHandler;
                if (handler != null && t.Method.MethodID.Equals(OcaEventHandler.OnEventMethodID))
                {
                    handler.OnEvent(session, ocaEvent, eventData);
                    delivered++;
                }
            }
            return delivered;
        }
    }
}
