/*
 * Managed views of a native neighbor-discovery helper. It has one parameterless count-change
 * notification, and a refresh callback returns success as a one-byte boolean. The handle record
 * and the event-handler record share the layouts of the other helpers. The refresh shapes that
 * take an IOmneoNeighborDiscovery pointer match the signature of Module1.IsNeighborDiscoveryReady.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace OmneoNeighborDiscoveryHelper
{
	
	public interface IOmneoNeighborDiscoveryNotificationEventHandler
	{
		void NeighborCountChanged();
	}

	[StructLayout(LayoutKind.Explicit, Size = 312)]
	public struct OmneoNeighborDiscoveryHelper
	{
		public unsafe ref UInt64 m_handle
		{
			get
			{
				fixed (OmneoNeighborDiscoveryHelper* ptr = &this)
				{
					return ref Unsafe.AsRef<UInt64>((void*)ptr);
				}
			}
		}
	}
	
	public delegate void OmneoNeighborDiscoveryNeighborCountChangedAction(); 
	
	internal delegate void OmneoNeighborDiscoveryNeighborCountChangedAction2();
	
	internal unsafe delegate void OmneoNeighborDiscoveryNeighborCountChangedAction3(OmneoNeighborDiscoveryHelper* helper);
	
	public unsafe delegate void OmneoNeighborDiscoveryNeighborCountChangedActionStdCall(OmneoNeighborDiscoveryHelper* helper);
	
	/// <summary>
	/// The boolean result is marshalled as one byte, so a true result reaches native code as 1 in a
	/// single byte.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	public delegate bool OmneoNeighborDiscoveryRefreshAction();
	
	[return: MarshalAs(UnmanagedType.U1)]
	internal delegate bool OmneoNeighborDiscoveryRefreshAction2();
	
	/// <summary>
	/// These shapes receive the discovery object's address instead of the helper record's.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe delegate bool OmneoNeighborDiscoveryRefreshAction3(IOmneoNeighborDiscovery* discovery);
	
	[return: MarshalAs(UnmanagedType.U1)]
	public unsafe delegate bool OmneoNeighborDiscoveryRefreshActionStdCall(IOmneoNeighborDiscovery* discovery);

	[StructLayout(LayoutKind.Explicit, Size = 16)]
	public struct EventHandlerDelegate
	{
		public unsafe ref OcfHostInterfaceEventHelper.IEventHandler m_eventHandler
		{
			get
			{
				fixed (EventHandlerDelegate* ptr = &this)
				{
					return ref Unsafe.AsRef<OcfHostInterfaceEventHelper.IEventHandler>((byte*)ptr + 8);
				}
			}
		}
	}
}
