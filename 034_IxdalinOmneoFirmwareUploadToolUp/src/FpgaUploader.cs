using Ixdalin.CAP.OCP.Data;
using Ixdalin.CAP.OCP.LogClasses;
using Ixdalin.Omneo.FirmwareUploadTool.Definitions;
using Ixdalin.Omneo.FirmwareUploadTool.IO;
using Ixdalin.Omneo.Helpers;
using System;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.FpgaMicroBlaze
{
    /// <summary>
    ///     An <see cref="IFirmwareImageUploader"/> for uploading firmware images to FPGAs in an Omneo device.
    /// </summary>
    public class FpgaUploader : FpgaMicroBlazeUploader
    {
        #region Object variables
        /// <summary>
        /// Used as the object name in the exception thrown after disposal, so the message names
        /// this concrete uploader rather than the base class.
        /// </summary>
        private const string OBJECT_NAME = nameof(FpgaUploader);
        /// <summary>
        /// Passed to the base constructor as the base image file name, which ties this uploader to
        /// the images meant for the FPGA.
        /// </summary>
        private const string BASE_IMAGE_FILE_NAME = "FPGA";
        #endregion
        #region Properties

        /// <summary>
        /// Returns the component that is being uploaded to.
        /// </summary>
        public override OcpComponent ComponentType
        {
            get
            {
                // Reading the component after disposal throws instead of returning a value, so
                // callers cannot keep targeting a released uploader.
                if (!Disposed)
                {
                    return OcpComponent.Fpga;
                }
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        #endregion

        /// <summary>
        ///     Default constructor.
        /// </summary>
        public FpgaUploader() : base(BASE_IMAGE_FILE_NAME)
        {
        }

        /// <summary>
        ///     Releases unmanaged and - optionally - managed resources.
        /// </summary>
        /// <param name="disposing"> true to release both managed and unmanaged resources;
        ///                          false to release only unmanaged resources. </param>
        protected override void Dispose(bool disposing)
        {
            // Adds no cleanup of its own; all release work and the Disposed flag are left to the
            // base class.
            base.Dispose(disposing);
        }
    }
}
