namespace Ixdalin.Omneo.DataTypes
{
    /// <summary>
    /// Type of an ARNI device (no copy lists its members; the native value passes through)
    /// </summary>
    public enum OmneoArniDeviceType : byte
    {
    }
}
