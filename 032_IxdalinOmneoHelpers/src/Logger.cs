using System;

namespace Ixdalin.Omneo.Helpers
{
    /// <summary>
    /// Every call is discarded.
    /// </summary>
    [Obsolete("Use the logging interface of Oca.HostInterface.Interfaces.OcfHostInterface instead. Implementation is made empty and will discard any logged messages.")]
    public class Logger
    {
        /// <summary>
        /// Discards the message.
        /// </summary>
        /// <param name="msg">The message to log.</param>
        /// <param name="args">The parameters used to denote the type of message.</param>
        public static void Log(String msg, params object[] args)
        {
        }
    }
}
