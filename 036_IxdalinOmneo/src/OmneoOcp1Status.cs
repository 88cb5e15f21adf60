namespace Ixdalin.Omneo.DataTypes
{
    /// <summary>
    /// Status the OMNEO agents return (no copy lists its members; same values as OcaStatus, to which callers cast it)
    /// </summary>
    public enum OmneoOcp1Status
    {
        /// <summary>
        /// OK
        /// </summary>
        OK = 0
    }
}
