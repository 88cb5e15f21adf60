using Oca.Occ.DataTypes;

namespace Ixdalin.Dalrenex.Windows
{
    /// <summary>
    /// This is the interface to the OcaDeviceBuilder classes.
    /// 
    /// The OcaDeviceBuilder class inherits from ocf::OcaDeviceBuilder
    /// and provides the build functions for the firmware manager of the device.
    /// </summary>
    /// <remarks>
    /// NOTE: This class IS GENERATED DO NOT MODIFY
    /// 
    /// </remarks>
    public class OcaDeviceBuilder : Oca.Ocf.OcaDeviceBuilder
    {
        public OcaDeviceBuilder() : base()
        {
        }

        /// <summary>
        /// This routine will call the BuildFirmwareManager routine
        /// </summary>
        /// <returns>true/false telling if success or not.</returns>
        /// <remarks>
        /// This routine explicitly builds the firmware manager object.  This will happen dynamically (uses the
        /// singleton) if not built already.
        /// </remarks>
        public override bool BuildFirmwareManager()
        {
            // The cast to OcaBoolean converts the result back through that type before it is
            // returned as bool.
            return (OcaBoolean)OcaFirmwareManager.Instance.Initialize();
        }

        /// <summary>
        /// This will master deinitialize the firmware manager.
        /// </summary>
        /// <returns>true/false telling if success or not.</returns>
        public override bool DestroyFirmwareManager()
        {
            // Shutdown must come first: disposing clears the singleton, so calling Instance
            // afterwards would create a fresh manager.
            bool bCheckShutdown = OcaFirmwareManager.Instance.Shutdown();

            //  Dispose of the singleton.  When the Dispose() is called the firmware manager will be terminated.
            using (OcaFirmwareManager.Instance) { };

            // Only the Shutdown result is returned; the disposal step gives no status.
            return bCheckShutdown;
        }
    }
}
