/*
 * Managed views of a native PTP clock helper. A global handler interface has one status callback.
 * A 312-byte handle record and a 32-byte per-interface status record expose fields at fixed
 * offsets, with delegate shapes for the status notification. The 16-byte event-handler record is
 * the one Module1's PTP chain and dispose helpers operate on.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

public interface IOmneoPTPClockEventHandler
{
	void StatusChanged();
}

namespace OmneoPTPClockHelper
{

	[StructLayout(LayoutKind.Explicit, Size = 312)]
	public struct OmneoPTPClockHelper
	{
		public unsafe ref UInt64 m_handle
		{
			get
			{
				fixed (OmneoPTPClockHelper* ptr = &this)
				{
					return ref Unsafe.AsRef<UInt64>((void*)ptr);
				}
			}
		}
	}
	
	/// <summary>
	/// Fields sit at fixed offsets: isValid at 0, state at 8 and offset at 16, with bytes 12 to 15
	/// left without an accessor.
	/// </summary>
	[StructLayout(LayoutKind.Explicit, Size = 32)]
	public struct OmneoPTPClockInterfaceStatus
	{
		/// <summary>
		/// isValid is a full 8-byte ulong; the code tests no specific values.
		/// </summary>
		public unsafe ref ulong isValid
		{
			get
			{
				fixed (OmneoPTPClockInterfaceStatus* ptr = &this)
				{
					return ref Unsafe.AsRef<ulong>((void*)ptr);
				}
			}
		}
		
		public unsafe ref int state
		{
			get
			{
				fixed (OmneoPTPClockInterfaceStatus* ptr = &this)
				{
					return ref Unsafe.AsRef<int>((byte*)ptr + 8);
				}
			}
		}
		
		/// <summary>
		/// The ref points 16 bytes into the record, so the ClockOffset value lives inside the
		/// 32-byte block.
		/// </summary>
		public unsafe ref ClockOffset offset
		{
			get
			{
				fixed (OmneoPTPClockInterfaceStatus* ptr = &this)
				{
					return ref Unsafe.AsRef<ClockOffset>((byte*)ptr + 16);
				}
			}
		}
	}

	public delegate void OmneoPTPClockStatusChangedAction(); 

	internal delegate void OmneoPTPClockStatusChangedAction2();
	
	internal unsafe delegate void OmneoPTPClockStatusChangedAction3(OmneoPTPClockHelper* helper);
	
	/// <summary>
	/// Like the internal 3 form, this passes the helper record's address to the status callback.
	/// </summary>
	public unsafe delegate void OmneoPTPClockStatusChangedActionStdCall(OmneoPTPClockHelper* helper);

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
