/*
 * Binds an OmneoServiceBrowser to a native service browser pointer and releases that pointer
 * through the native host instance. Both disposal paths release their own state first. They then
 * call the base class Dispose with the same flag in a finally block, so base cleanup still runs if
 * the release throws.
 */
using System;
using System.Runtime.InteropServices;

using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.HostInterface.Interfaces
{
    /// <summary>
    /// Omneo service browser interface
    /// </summary>
    public partial class OmneoServiceBrowser : Ocp1ServiceBrowser
    {
        #region IDisposable Members

        private bool m_bDisposed;

        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        protected override void Dispose([MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                try
                {
                    this.DisposeCore();
                }
                finally
                {
                    // Dispose of managed resources.
                    base.Dispose(true);
                }
            }
            else
            {
                try
                {
                    // Dispose of unmanaged resources.
                    this.ReleaseNative();
                }
                finally
                {
                    base.Dispose(false);
                }
            }
        }

        private unsafe void ReleaseNative()
        {
            Module1.ReleaseServiceBrowser(Module1.Omneo_Host_Interface_GetInstance(), this.m_native);
            // The pointer is nulled once released, so the wrapper no longer holds a reference to
            // the freed browser.
            this.m_native = null;
        }

        #endregion

        private unsafe IOcp1ServiceBrowser* m_native;
    }
}
