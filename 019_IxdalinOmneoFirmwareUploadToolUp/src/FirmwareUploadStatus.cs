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
        Aborted,

        // Names the UI (003) shows; they stand in no copy of this enum.
        Start = Active,
        Checking = Active,
        Uploading = Active,
        Done = Finished,
        Error = Failed,

        // Names the engine (055), its plug-ins and the console (054) use for the same states; each uploader
        // reports its start, success and failure under its own names.
        IDLE = Idle,
        WAITING = Waiting,
        WaitingForUpload = Waiting,
        ACTIVE = Active,
        Preparing = Active,
        Started = Active,
        InProgress = Active,
        Connected = Active,
        FIRMWARE_UPLOAD_STATUS_STARTED = Active,
        PASS = Finished,
        Succeeded = Finished,
        UploadSucceeded = Finished,
        Completed = Finished,
        UploadCompleted = Finished,
        Updated = Finished,
        FIRMWARE_UPLOAD_STATUS_FINISHED = Finished,
        FAILED = Failed,
        UploadFailed = Failed,
        FIRMWARE_UPLOAD_STATUS_ERROR = Failed,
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

        // Names the UI (003) and the engine (055) use; they stand in no copy of this enum.
        Discovered,
        FirmwareNotSupported,
        NOT_DISCOVERED,
        Idle,
        Application,
        Bootstrap,
        ExternalUploadStarted,

        // Other names of the states above.
        ConnectionFailed = FailedToConnect,
        NONE = None,
        PARTIAL = PartiallyDiscovered,
        DISCOVERED = Discovered,
    }

    #endregion // Enumerations
}
