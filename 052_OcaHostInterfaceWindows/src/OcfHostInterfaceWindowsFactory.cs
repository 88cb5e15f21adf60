/*
 * Windows OCF host factory whose members each forward to a Module1 routine: reset and upgrade
 * marking, reading and removing pending platform events, selectable descriptor sets for
 * select-style waiting, sleeping and a tick counter. The set pointer from CreateSelectableSet is
 * the one filled by AddToSelectableSet, passed to SelectObjects, queried with
 * SelectableSetContains and given to DestroySelectableSet. Disposal follows the same pattern as
 * the other host factories.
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
    public partial class OcfHostInterfaceWindowsFactory : OcfHostInterfaceFactory, IDisposable
    {
        private void ReleaseResources()
        {
            this.ReleaseNativeResources();
        }

        /// <summary>
        /// The flag is marshalled as a single byte and passed on unchanged.
        /// </summary>
        public override void MarkUpgradeOnReset([MarshalAs(UnmanagedType.U1)] bool bSecureOnly)
        {
            Module1.MarkUpgradeOnReset(bSecureOnly);
        }

        public override void SoftReset()
        {
            Module1.HostInterfaceSoftReset();
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public override unsafe bool GetFirstPendingPlatformEvent(int* eventID, byte** eventData)
        {
            // Module1 writes through the eventID and eventData pointers, and its bool result is
            // returned as one byte.
            return Module1.SelectGetEvent(eventID, eventData);
        }

        public override void RemoveFirstPendingPlatformEvent()
        {
            Module1.SelectRemoveFirstEvent();
        }

        public override unsafe void HandleConfigurationEvent(void* eventHandler, int eventID, byte* eventData)
        {
            // The untyped handler pointer is cast to the OCF configuration-changed handler type,
            // so callers must pass a pointer of that type.
            Module1.HandleOcfConfigurationEvent((OcfConfigurationHelper.IConfigurationChangedEventHandler*)eventHandler, eventID, eventData);
        }

        public override unsafe void* CreateSelectableSet(ushort nrObjects)
        {
            // The returned pointer is what the other selectable-set members take as their set
            // argument.
            return Module1.CreateSelectableSet();
        }

        public override unsafe void AddToSelectableSet(void* platformSet, int descriptor)
        {
            Module1.AddToSelectableSet(platformSet, descriptor);
        }

        public override unsafe int SelectObjects(int fdMax, void* readSet, void* writeSet, void* exceptSet, int timeout, uint* nrEvents)
        {
            // fdMax, the three sets and the timeout go to Module1 as given, and the event count
            // comes back through nrEvents.
            return Module1.SelectObjects(fdMax, readSet, writeSet, exceptSet, timeout, nrEvents);
        }

        public override int SelectError
        {
            get
            {
                // Read this after SelectObjects to get Module1's last select error.
                return Module1.HostInterfaceGetLastSelectError();
            }
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public override unsafe bool SelectableSetContains(void* platformSet, int descriptor)
        {
            return Module1.SelectableSetContains(platformSet, descriptor);
        }

        public override unsafe void DestroySelectableSet(void* platformSet)
        {
            Module1.DestroySelectableSet(platformSet);
        }

        public override void ThreadSleep(int interval)
        {
            Module1.ThreadSleep(interval);
        }

        public override uint TimerTickCount
        {
            get
            {
                // The count is an unsigned 32-bit value, so take the difference between two
                // readings with unsigned arithmetic to get through wraparound. For example, 5 -
                // 4294967295 wraps to 6.
                return Module1.GetTickCount();
            }
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Both branches end in ReleaseNativeResources, so finalization and explicit disposal
            // release the same state.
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
            GC.SuppressFinalize(this);
        }
    }
}
