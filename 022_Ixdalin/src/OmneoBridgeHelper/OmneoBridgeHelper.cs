/*
 * Managed views of a native helper with three notifications, two without arguments and one
 * carrying a one-byte boolean. A 312-byte handle record and a 16-byte event-handler record follow
 * the same layouts as the other helpers, and an 8-byte resource record wraps a single std.lb
 * value. Each notification has a public delegate, internal 2 and 3 forms, and a StdCall form that
 * also passes the helper record.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace OmneoBridgeHelper
{
	
	public interface IOmneoBridgeNotificationEventHandler
	{
		void MediaClockConfigurationChanged();
		void MediaClockConfigurationLost();
		void BridgingOverAes67Changed([MarshalAs(UnmanagedType.U1)] bool enabled);
	}

	[StructLayout(LayoutKind.Explicit, Size = 312)]
	public struct OmneoBridgeHelper
	{
		public unsafe ref UInt64 m_handle
		{
			get
			{
				fixed (OmneoBridgeHelper* ptr = &this)
				{
					return ref Unsafe.AsRef<UInt64>((void*)ptr);
				}
			}
		}
	}

	public delegate void OmneoBridgeMediaClockConfigurationChangedAction(); 
	
	public delegate void OmneoBridgeMediaClockConfigurationLostAction(); 
	
	public delegate void OmneoBridgeBridgingOverAes67ChangedAction([MarshalAs(UnmanagedType.U1)] bool enabled);
	
	/// <summary>
	/// The whole 8-byte record is the m_aes67Address value, read and written through a ref at
	/// offset 0.
	/// </summary>
	[StructLayout(LayoutKind.Explicit, Size = 8)]
	public struct OmneoBridgeResource
	{
		public unsafe ref std.lb m_aes67Address
		{
			get
			{
				fixed (OmneoBridgeResource* ptr = &this)
				{
					return ref Unsafe.AsRef<std.lb>((void*)ptr);
				}
			}
		}
	}
	
	internal delegate void OmneoBridgeMediaClockConfigurationChangedAction2();
	
	internal unsafe delegate void OmneoBridgeMediaClockConfigurationChangedAction3(OmneoBridgeHelper* helper);
	
	internal delegate void OmneoBridgeMediaClockConfigurationLostAction2();
	
	internal unsafe delegate void OmneoBridgeMediaClockConfigurationLostAction3(OmneoBridgeHelper* helper);
	
	/// <summary>
	/// The form without a helper pointer keeps only the boolean; the 3 and StdCall forms append the
	/// helper record's address.
	/// </summary>
	internal delegate void OmneoBridgeBridgingOverAes67ChangedAction2([MarshalAs(UnmanagedType.U1)] bool enabled);
	
	internal unsafe delegate void OmneoBridgeBridgingOverAes67ChangedAction3([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoBridgeHelper* helper);
	
	public unsafe delegate void OmneoBridgeMediaClockConfigurationChangedActionStdCall(OmneoBridgeHelper* helper);
	
	public unsafe delegate void OmneoBridgeMediaClockConfigurationLostActionStdCall(OmneoBridgeHelper* helper);
	
	public unsafe delegate void OmneoBridgeBridgingOverAes67ChangedActionStdCall([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoBridgeHelper* helper);
	
	
	[StructLayout(LayoutKind.Explicit, Size = 16)]
	public struct EventHandlerDelegate
	{
		public unsafe ref OcfHostInterfaceEventHelper.IEventHandler m_eventHandler
		{
			get
			{
				fixed (EventHandlerDelegate* ptr = &this)
				{
					// Offset 8 holds the shared IEventHandler, the same position as in every other
					// helper's EventHandlerDelegate.
					return ref Unsafe.AsRef<OcfHostInterfaceEventHelper.IEventHandler>((byte*)ptr + 8);
				}
			}
		}
	}
}
