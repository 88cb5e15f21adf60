namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    #region Enumerations

    /// <summary>
    /// The upload state for each image uploader
    /// </summary>
    public enum FirmwareUploadStatus
    {
        /// <summary>
        /// Idle is explicitly 0, so a default-initialised status reads as Idle. The values increase
        /// in declaration order, so inserting a new member renumbers the later ones.
        /// </summary>
        Idle = 0,
        Waiting,
        Active,
        Finished,
        Failed,

        // Names the UI (003) shows; they stand in no copy of this enum.
        Start,
        Checking,
        Uploading,
        Done,
        Error,
    }

    /// <summary>
    /// The connection status
    /// </summary>
    public enum FirmwareUploadConnectionStatus
    {
        /// <summary>
        /// no status
        /// </summary>
        None,

        /// <summary>
        /// Lost the connection
        /// </summary>
        Lost,

        /// <summary>
        /// discovered but have not got all the information
        /// </summary>
        PartiallyDiscovered,

        /// <summary>
        /// failed to connect
        /// </summary>
        FailedToConnect,

        /// <summary>
        /// Failed to get information
        /// </summary>
        FailedToRetrieveInformation,

        /// <summary>
        /// Failsafe mode
        /// </summary>
        Failsafe,

        // Names the UI (003) shows; they stand in no copy of this enum.
        Discovered,
        ConnectionFailed,
        FirmwareNotSupported,
    }

    #endregion // Enumerations
}
