/*
 * Windows Ocp1 host factory that supplies socket library hooks, byte-order conversion of 16, 32
 * and 64 bit values through Module1, and network event dispatch. Socket startup and cleanup do no
 * work here and return 0. Disposal matches the other host factories: explicit Dispose releases
 * through ReleaseResources and suppresses finalization.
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
    public partial class Ocp1HostInterfaceWindowsFactory : Ocp1HostInterfaceFactory, IDisposable
    {
        private void ReleaseResources()
        {
            this.ReleaseNativeResources();
        }

        public override int StartupSocketLibrary()
        {
            // No library start-up is done, and callers get 0 on every call.
            return 0;
        }

        public override int CleanupSocketLibrary()
        {
            // Nothing is torn down either, so this also returns 0 on every call.
            return 0;
        }

        public override ushort ConvertFromHostByteOrderToNetworkOrder(ushort hostshort)
        {
            // Network order is big-endian, so on a little-endian host 0x1234 becomes 0x3412. The
            // overload, and so the width, is picked by the argument's type.
            return Module1.ConvertToNetworkByteOrderShort(hostshort);
        }

        public override uint ConvertFromHostByteOrderToNetworkOrder(uint hostlong)
        {
            return Module1.ConvertToNetworkByteOrderLong(hostlong);
        }

        public override ulong ConvertFromHostByteOrderToNetworkOrder(ulong hostlonglong)
        {
            return Module1.ConvertToNetworkByteOrderLongLong(hostlonglong);
        }

        public override ushort ConvertFromNetworkOrderToHostByteOrder(ushort netshort)
        {
            // Reverses the host-to-network conversion of the matching width.
            return Module1.ConvertToHostByteOrderShort(netshort);
        }

        public override uint ConvertFromNetworkOrderToHostByteOrder(uint netlong)
        {
            return Module1.ConvertToHostByteOrderLong(netlong);
        }

        public override ulong ConvertFromNetworkOrderToHostByteOrder(ulong netlonglong)
        {
            return Module1.ConvertToHostByteOrderLongLong(netlonglong);
        }

        public override unsafe void HandleNetworkEvent(void* eventHandler, int eventID, byte* eventData)
        {
            // The untyped handler pointer is cast to the Ocp1 network-changed handler type, so
            // callers must pass a pointer of that type.
            Module1.HandleOcp1NetworkEvent((Ocp1NetworkHelper.INetworkChangedEventHandler*)eventHandler, eventID, eventData);
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Both branches end in ReleaseNativeResources, so a finalizer and explicit disposal
            // free the same state.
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
            // Skips finalization once the object has been released explicitly.
            GC.SuppressFinalize(this);
        }
    }
}
