/*
 * Holds a single registration type string, set by the constructor and readable or replaceable
 * through the RegistrationType property; the class is sealed and internal to its assembly.
 */
using Oca.Library.Core;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    internal sealed class DeviceRegistration
    {
        #region FIELDS
        private string m_registrationType;
        #endregion



        #region PROPERTIES

        public string RegistrationType
        {
            set { m_registrationType = value; }
            get { return m_registrationType; }
        }
        #endregion


        #region CONSTRUCTOR

        public DeviceRegistration(string registrationType)
        {
            m_registrationType = registrationType;
        }
        #endregion
    }
}
