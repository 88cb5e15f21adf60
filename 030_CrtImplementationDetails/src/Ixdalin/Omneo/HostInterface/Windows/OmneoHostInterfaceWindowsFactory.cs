/*
 * Wraps a native factory object, held in m_native, behind the managed OmneoHostInterfaceFactory
 * API. The constructor allocates and builds the native object through Module1. The event handlers,
 * key generation and controller count pass their arguments on to Module1 functions. Disposal
 * releases the native object through ReleaseNative.
 */
using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using Ixdalin.Omneo.HostInterface.Interfaces;

namespace Ixdalin.Omneo.HostInterface.Windows
{
    public partial class OmneoHostInterfaceWindowsFactory : Ixdalin.Omneo.HostInterface.Interfaces.OmneoHostInterfaceFactory, IDisposable
    {
        public override ushort NumberOfConnectedControllers
        {
            get
            {
                return Module1.RetrieveNumberOfConnectedControllers();
            }
            set
            {
                Module1.StoreNumberOfConnectedControllers(value);
            }
        }

        public unsafe OmneoHostInterfaceWindowsFactory()
            : base()
        {
            m_native = null;
            // Allocates 8 bytes for the native object. m_native is set only after construction
            // succeeds. If construction throws, the block is deleted and the exception is
            // rethrown, and the field stays null. A null allocation also leaves it null.
            global::OmneoHostInterfaceWindowsFactory* allocated = (global::OmneoHostInterfaceWindowsFactory*)Module1.@new(8u);
            global::OmneoHostInterfaceWindowsFactory* constructed;
            try
            {
                constructed = allocated != null ? Module1.ConstructWindowsFactory(allocated) : null;
            }
            catch
            {
                Module1.delete((void*)allocated);
                throw;
            }
            m_native = constructed;
        }

        private void Cleanup()
        {
            ReleaseNative();
        }

        public override unsafe void HandleArniEvent(void* eventHandler, int eventID, byte* eventData)
        {
            // Each Handle method casts the untyped handler pointer to the interface type its
            // Module1 function expects, so callers must pass a pointer of that type.
            Module1.HandleArniEvent((OmneoArniHelper.IOmneoArniNotificationEventHandler*)eventHandler,
                eventID, eventData);
        }

        public override unsafe void HandleBridgeEvent(void* eventHandler, int eventID, byte* eventData)
        {
            Module1.HandleBridgeEvent((OmneoBridgeHelper.IOmneoBridgeNotificationEventHandler*)eventHandler,
                eventID, eventData);
        }

        public override unsafe void HandleDanteNodeEvent(void* eventHandler, int eventID, byte* eventData)
        {
            Module1.HandleOmneoDanteNodeEvent((OmneoDanteNodeHelper.IDanteNodeChangedEventHandler*)eventHandler,
                eventID, eventData);
        }

        public override unsafe void HandleNeighborDiscoveryEvent(void* eventHandler, int eventID, byte* eventData)
        {
            Module1.HandleNeighborDiscoveryEvent((OmneoNeighborDiscoveryHelper.IOmneoNeighborDiscoveryNotificationEventHandler*)eventHandler,
                eventID, eventData);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public override unsafe bool GenerateAesKey(byte keySize, byte* key)
        {
            return Module1.GenerateAesKey(keySize, key);
        }

        public override bool NetworkHealthy
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                // Returns true on every call without reading any state.
                return true;
            }
        }

        /// <summary>
        /// Writes true to the byte at offset 4 of the native object, so m_native must be non-null,
        /// as it is after a successful construction.
        /// </summary>
        public unsafe void EnableNeighborDiscovery()
        {
            *(bool*)((byte*)m_native + 4) = true;
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Both branches reach ReleaseNative, because Cleanup only calls it.
            if (disposing)
            {
                Cleanup();
                return;
            }
            ReleaseNative();
        }

        public sealed override void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
