namespace Ixdalin.Omneo.DataTypes
{
    /// <summary>
    /// State of an ARNI port (no copy lists its members; the native value passes through)
    /// </summary>
    public enum OmneoArniPortState : byte
    {
    }
}
