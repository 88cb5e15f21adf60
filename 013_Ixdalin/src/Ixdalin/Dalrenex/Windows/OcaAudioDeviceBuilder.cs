using Oca.Occ.DataTypes;

namespace Ixdalin.Dalrenex.Windows
{
    /// <summary>
    /// This is the interface to the OcaDeviceBuilder for audio devices.
    /// 
    /// The OcaAudioDeviceBuilder class inherits from ocf::OcaAudioDeviceBuilder
    /// and provides the build functions for the firmware manager of the audio device.
    /// </summary>
    /// <remarks>
    /// NOTE: THIS CLASS IS GENERATED DO NOT MODIFY
    /// </remarks>
    public class OcaAudioDeviceBuilder : Oca.Ocf.OcaAudioDeviceBuilder
    {
        public OcaAudioDeviceBuilder() : base()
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
            // Instance creates the singleton on first use, so this also builds the manager if
            // nothing has touched it yet.
            return OcaFirmwareManager.Instance.Initialize();
        }

        /// <summary>
        /// This will master deinitialize the firmware manager.
        /// </summary>
        /// <returns>true/false telling if success or not.</returns>
        public override bool DestroyFirmwareManager()
        {
            // Shutdown runs before disposal because disposal clears the singleton; a later
            // Instance call would build a new manager.
            bool bCheckShutdown = OcaFirmwareManager.Instance.Shutdown();

            //  Dispose of the singleton.  When the Dispose() is called the firmware manager will be terminated.
            using (OcaFirmwareManager.Instance) { };

            // Only the Shutdown result is reported; disposal returns nothing and any exception it
            // throws propagates.
            return bCheckShutdown;
        }
    }
}
