/*
 * Managed views of a native helper with a single parameterless notification. The 312-byte record
 * exposes its handle at offset 0, and the 16-byte event-handler record places the shared
 * IEventHandler at offset 8, where Module1's Arni chain and dispose helpers use it.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace OmneoArniHelper
{
	
	public interface IOmneoArniNotificationEventHandler
	{
		void MigrationAborted();
	}

	[StructLayout(LayoutKind.Explicit, Size = 312)]
	public struct OmneoArniHelper
	{
		public unsafe ref UInt64 m_handle
		{
			get
			{
				fixed (OmneoArniHelper* ptr = &this)
				{
					return ref Unsafe.AsRef<UInt64>((void*)ptr);
				}
			}
		}
	}

	public delegate void OmneoArniMigrationAbortedAction(); 
	
	internal delegate void OmneoArniMigrationAbortedAction2();
	
	/// <summary>
	/// Unlike the parameterless forms above, this shape and the StdCall one pass the helper
	/// record's address.
	/// </summary>
	internal unsafe delegate void OmneoArniMigrationAbortedAction3(OmneoArniHelper* helper);
	
	public unsafe delegate void OmneoArniMigrationAbortedActionStdCall(OmneoArniHelper* helper);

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
