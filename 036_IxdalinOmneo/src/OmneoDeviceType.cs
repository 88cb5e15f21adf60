namespace Ixdalin.Omneo.DataTypes
{
    /// <summary>
    /// Type of the device an OMNEO OCP.1 network runs on (no copy holds it; 055 uses Undefined)
    /// </summary>
    public enum OmneoDeviceType : byte
    {
        /// <summary>
        /// Undefined
        /// </summary>
        Undefined = 0
    }
}
