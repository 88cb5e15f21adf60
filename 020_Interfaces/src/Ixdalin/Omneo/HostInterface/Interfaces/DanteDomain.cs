namespace Ixdalin.Omneo.HostInterface.Interfaces
{
    /// <summary>
    /// Dante encoding
    /// </summary>
    public enum DanteEncoding : byte
    {
        //! No encoding
        /// <summary>
        /// No encoding
        /// </summary>
        None = 0,

        //! PCM 16
        /// <summary>
        /// PCM 16
        /// </summary>
        Pcm16 = 1,

        //! PCM 24
        /// <summary>
        /// PCM 24
        /// </summary>
        Pcm24 = 2,

        //! PCM 32
        /// <summary>
        /// PCM 32
        /// </summary>
        Pcm32 = 3,

        //! Maximum
        /// <summary>
        /// Maximum
        /// </summary>
        Maximum = 4,

        //! Domain encoding extension point
        /// <summary>
        /// Domain encoding extension point
        /// </summary>
        ExtensionPoint = 0x41
    }

    /// <summary>
    /// State of a Dante receive subscription
    /// </summary>
    public enum ReceiverStatus : byte
    {
        //! For some reason, this flow doesn't exist
        /// <summary>
        /// None
        /// </summary>
        None,

        //! This flow is in the process of being connected, but hasn't finished
        /// <summary>
        /// InProgress
        /// </summary>
        InProgress,

        //! This flow is setup and ready to go
        /// <summary>
        /// Connected
        /// </summary>
        Connected,

        //! There's been an error connecting this flow
        /// <summary>
        /// Error
        /// </summary>
        Error,

        //! The current maximum receiver state; all valid states lie below it
        /// <summary>
        /// Maximum
        /// </summary>
        Maximum
    }
}
