namespace Ixdalin.Omneo.DataTypes.NeighborDiscovery
{
    /// <summary>
    /// Neighbour information carried by the neighbours-changed event (no copy holds it; the event args only store it)
    /// </summary>
    public sealed class OmneoNeighborsChangedEventData
    {
    }
}
