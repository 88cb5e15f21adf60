namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.FpgaMicroBlaze
{
    using System;
    using Ixdalin.CAP.OCP.Data;

    /// <summary>
    /// Manages FPGA uploads
    /// </summary>
    public class FpgaUploader : FpgaMicroBlazeUploader, IFirmwareImageUploader, IFirmwareUploadManagerUser
    {        
        /// <summary>
        /// Name of the object (for ObjectDisposedException)
        /// </summary>
        private const string OBJECT_NAME = "FpgaUploader";

        /// <summary>
        /// Base filename of the file image for this uploader
        /// </summary>
        private const string BASE_IMAGE_FILE_NAME = "FPGA";

        /// <summary>
        /// Initializes a new instance of the <see cref="FpgaUploader" /> class.
        /// </summary>
        public FpgaUploader()
            : base(BASE_IMAGE_FILE_NAME)
        {
            // Nothing to do
        }

        /// <summary>
        /// Gets the <see cref="OcpComponent" /> that is managed by the uploader.
        /// </summary>
        public override OcpComponent ComponentType
        {
            // Disposal is checked on every read, so asking a disposed uploader which component it
            // manages fails instead of returning a stale answer.
            get
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                // This value is what separates this uploader from the MicroBlaze one, which shares
                // the same base class and differs only in this and its image file name.
                return OcpComponent.OCP_COMPONENT_FPGA;
            }
        }

        /// <summary>
        /// Performs the user-defined tasks associated with freeing, releasing,
        /// or resetting this instance.
        /// </summary>
        /// <param name="disposing">if set to <c>true</c>, called from Dispose().
        /// If false, called from the destructor.</param>
        protected override void Dispose(bool disposing)
        {
            // probably don't have to worry about checking disposing versus
            // if we're called from the destructor because we're not disposing
            // any native dependencies
            base.Dispose(disposing);
        }
    }
}
