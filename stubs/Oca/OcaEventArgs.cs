// Stand-in for the outside OCA controller library (Oca.Occ.Proxies.Events): event data with the subscription
// context, and property-changed event data; the members the OMNEO event args of Ixdalin.Omneo use.
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.EventSubscription;
using Oca.Occ.DataTypes.Framework;

namespace Oca.Occ.Proxies.Events
{
    public partial class OcaEventArgs
    {
        public OcaEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo) : this(sessionID, emitterONo)
        {
            Context = context;
        }

        /// <summary>Context the subscription was made with.</summary>
        public OcaBlob Context { get; }
    }

    /// <summary>Event data of a property change.</summary>
    public partial class PropertyChangedEventArgs : OcaEventArgs
    {
        public PropertyChangedEventArgs(OcaSessionID sessionID, OcaBlob context, OcaONo emitterONo, OcaPropertyChangeType changeType)
            : base(sessionID, context, emitterONo)
        {
            ChangeType = changeType;
        }

        public OcaPropertyChangeType ChangeType { get; }
    }
}

