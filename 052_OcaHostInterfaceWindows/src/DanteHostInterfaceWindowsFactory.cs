/*
 * Windows Dante host factory that hands Dante node events to Module1 and frees its resources
 * through the dispose pattern. Explicit Dispose and the non-disposing path both end in
 * ReleaseNativeResources.
 */
using System;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Security;
using Oca.HostInterface.Interfaces;
using System.Runtime.CompilerServices;
using System.Security.Permissions;
using System.Runtime;
using System.Runtime.ExceptionServices;

namespace Oca.HostInterface.Windows
{
    public partial class DanteHostInterfaceWindowsFactory : DanteHostInterfaceFactory, IDisposable
    {
        /// <summary>
        /// Release step used on the disposing path, which here comes down to
        /// ReleaseNativeResources.
        /// </summary>
        private void ReleaseResources()
        {
            this.ReleaseNativeResources();
        }

        public override unsafe void HandleDanteNodeEvent(void* eventHandler, int eventID, byte* eventData)
        {
            // The untyped handler pointer is cast to the Dante node-changed handler type that
            // Module1 takes, so callers must pass a pointer of that type.
            Module1.HandleDanteNodeEvent((DanteNodeHelper.IDanteNodeChangedEventHandler*)eventHandler, eventID, eventData);
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                this.ReleaseResources();
            }
            else
            {
                this.ReleaseNativeResources();
            }
        }

        public sealed override void Dispose()
        {
            this.Dispose(disposing: true);
            // Keeps the runtime from running a finalizer for an object that has already been
            // released.
            GC.SuppressFinalize(this);
        }
    }
}
