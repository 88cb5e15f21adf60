namespace Ixdalin.Omneo
{
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Framework;
    using Oca.Occ.Proxies.Agents;

    /// <summary>
    /// OMNEO serial number agent (no copy holds it; 055 finds it among a device's block members by its class id)
    /// </summary>
    public static class OmneoSerialNumberAgent
    {
        /// <summary>
        /// OCA class id of the serial number agent (dotted text)
        /// </summary>
        public static string ClassID
        {
            get { return NativeModule.SerialNumberAgentClassID(); }
        }
    }

    /// <summary>
    /// Proxy of a device's OMNEO serial number agent
    /// </summary>
    public class OmneoSerialNumberAgentProxy : OcaAgentProxy
    {
        public OmneoSerialNumberAgentProxy(OcaSessionID sessionID, OcaONo targetONo)
            : base(sessionID, targetONo)
        {
        }

        /// <summary>
        /// Retrieves the device's serial number
        /// </summary>
        public OcaStatus GetSerialNumber(out OcaString serialNumber)
        {
            string serial;
            OcaStatus status = (OcaStatus)NativeModule.OmneoSerialNumberAgentGetSerialNumber((ushort)this.SessionID, out serial);
            serialNumber = null != serial ? new OcaString(serial) : null;
            return status;
        }
    }
}
