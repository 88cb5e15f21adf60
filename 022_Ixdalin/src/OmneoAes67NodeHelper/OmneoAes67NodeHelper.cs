/*
 * Managed views of a native node helper that reports two boolean state changes. A 312-byte record
 * carries the handle in its first eight bytes. Four delegate shapes are declared for each
 * notification. A 16-byte event-handler record keeps the shared IEventHandler at offset 8, and
 * Module1's Aes67 chain and dispose helpers operate on it.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace OmneoAes67NodeHelper
{
	
	/// <summary>
	/// Each callback receives the new state as a one-byte boolean, matching the U1 marshalling used
	/// by the delegates below.
	/// </summary>
	public interface IAes67NodeChangedEventHandler
	{
		void AdvertisementSessionChanged([MarshalAs(UnmanagedType.U1)] bool advertised);
		void RedundancyChanged([MarshalAs(UnmanagedType.U1)] bool redundant);
	}

	[StructLayout(LayoutKind.Explicit, Size = 312)]
	public struct OmneoAes67NodeHelper
	{
		/// <summary>
		/// The returned ref aliases offset 0 of this record, so writing through it changes the
		/// stored handle in place.
		/// </summary>
		public unsafe ref UInt64 m_handle
		{
			get
			{
				fixed (OmneoAes67NodeHelper* ptr = &this)
				{
					return ref Unsafe.AsRef<UInt64>((void*)ptr);
				}
			}
		}
	}
	
	public delegate void AdvertisementSessionChangedAction([MarshalAs(UnmanagedType.U1)] bool advertised);
	
	public delegate void RedundancyChangedAction([MarshalAs(UnmanagedType.U1)] bool redundant);
	
	/// <summary>
	/// The internal shapes add either a ref to the handler interface or a pointer to the helper
	/// record after the boolean.
	/// </summary>
	internal delegate void AdvertisementSessionChangedAction2([MarshalAs(UnmanagedType.U1)] bool advertised, ref IAes67NodeChangedEventHandler handler);
	
	internal delegate void RedundancyChangedAction2([MarshalAs(UnmanagedType.U1)] bool redundant, ref IAes67NodeChangedEventHandler handler);
	
	internal unsafe delegate void AdvertisementSessionChangedAction3([MarshalAs(UnmanagedType.U1)] bool advertised, OmneoAes67NodeHelper* helper);
	
	internal unsafe delegate void RedundancyChangedAction3([MarshalAs(UnmanagedType.U1)] bool redundant, OmneoAes67NodeHelper* helper);
	
	public unsafe delegate void AdvertisementSessionChangedActionStdCall([MarshalAs(UnmanagedType.U1)] bool advertised, OmneoAes67NodeHelper* helper);
	
	public unsafe delegate void RedundancyChangedActionStdCall([MarshalAs(UnmanagedType.U1)] bool redundant, OmneoAes67NodeHelper* helper);

	[StructLayout(LayoutKind.Explicit, Size = 16)]
	public struct EventHandlerDelegate
	{
		public unsafe ref OcfHostInterfaceEventHelper.IEventHandler m_eventHandler
		{
			get
			{
				fixed (EventHandlerDelegate* ptr = &this)
				{
					// Only the second 8-byte word is exposed; the first word at offset 0 has no
					// accessor.
					return ref Unsafe.AsRef<OcfHostInterfaceEventHelper.IEventHandler>((byte*)ptr + 8);
				}
			}
		}
	}
}
