/*
 * Managed views of a native node helper that reports six boolean mode notifications. Each
 * notification has four delegate shapes: a public one with the boolean only, an internal one that
 * adds a ref to the handler interface, an internal one that adds the helper record's address, and
 * a public StdCall-named one with the same arguments as the third. The 312-byte handle record and
 * the 16-byte event-handler record share the layouts of the other helpers, and Module1's Dante
 * chain and dispose helpers operate on the latter.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace OmneoDanteNodeHelper
{
	
	/// <summary>
	/// Every method takes a single boolean marshalled as one byte, so the native side must pass 0
	/// or 1 in one byte rather than a wider int.
	/// </summary>
	public interface IDanteNodeChangedEventHandler
	{
		void RXRedundancyModeChanged([MarshalAs(UnmanagedType.U1)] bool enabled);
		void RXRedundancyModeLost([MarshalAs(UnmanagedType.U1)] bool enabled);
		void TXRedundancyModeChanged([MarshalAs(UnmanagedType.U1)] bool enabled);
		void TXRedundancyModeLost([MarshalAs(UnmanagedType.U1)] bool enabled);
		void LargePacketModeChanged([MarshalAs(UnmanagedType.U1)] bool enabled);
		void LargePacketModeLost([MarshalAs(UnmanagedType.U1)] bool enabled);
	}

	[StructLayout(LayoutKind.Explicit, Size = 312)]
	public struct OmneoDanteNodeHelper
	{
		/// <summary>
		/// A ref to offset 0 of the 312-byte record; writes change the stored handle in place.
		/// </summary>
		public unsafe ref UInt64 m_handle
		{
			get
			{
				fixed (OmneoDanteNodeHelper* ptr = &this)
				{
					return ref Unsafe.AsRef<UInt64>((void*)ptr);
				}
			}
		}
	}
	
	/// <summary>
	/// Public single-argument shapes, one per interface method, in the same order as the interface.
	/// </summary>
	public delegate void DanteNodeRXRedundancyModeChangedAction([MarshalAs(UnmanagedType.U1)] bool enabled);
	
	public delegate void DanteNodeRXRedundancyModeLostAction([MarshalAs(UnmanagedType.U1)] bool enabled);
	
	public delegate void DanteTXRedundancyModeChangedAction([MarshalAs(UnmanagedType.U1)] bool enabled);
	
	public delegate void DanteTXRedundancyModeLostAction([MarshalAs(UnmanagedType.U1)] bool enabled);
	
	public delegate void DanteLargePacketModeChangedAction([MarshalAs(UnmanagedType.U1)] bool enabled);
	
	public delegate void DanteLargePacketModeLostAction([MarshalAs(UnmanagedType.U1)] bool enabled);
	
	/// <summary>
	/// Each of these internal shapes adds a ref to the handler interface after the boolean.
	/// </summary>
	internal delegate void DanteNodeRXRedundancyModeChangedAction2([MarshalAs(UnmanagedType.U1)] bool enabled, ref IDanteNodeChangedEventHandler handler);
	
	internal delegate void DanteNodeRXRedundancyModeLostAction2([MarshalAs(UnmanagedType.U1)] bool enabled, ref IDanteNodeChangedEventHandler handler);
	
	internal delegate void DanteTXRedundancyModeChangedAction2([MarshalAs(UnmanagedType.U1)] bool enabled, ref IDanteNodeChangedEventHandler handler);
	
	internal delegate void DanteTXRedundancyModeLostAction2([MarshalAs(UnmanagedType.U1)] bool enabled, ref IDanteNodeChangedEventHandler handler);
	
	internal delegate void DanteLargePacketModeChangedAction2([MarshalAs(UnmanagedType.U1)] bool enabled, ref IDanteNodeChangedEventHandler handler);
	
	internal delegate void DanteLargePacketModeLostAction2([MarshalAs(UnmanagedType.U1)] bool enabled, ref IDanteNodeChangedEventHandler handler);
	
	/// <summary>
	/// Each of these internal shapes adds the helper record's address after the boolean.
	/// </summary>
	internal unsafe delegate void DanteNodeRXRedundancyModeChangedAction3([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);
	
	internal unsafe delegate void DanteNodeRXRedundancyModeLostAction3([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);
	
	internal unsafe delegate void DanteTXRedundancyModeChangedAction3([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);
	
	internal unsafe delegate void DanteTXRedundancyModeLostAction3([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);
	
	internal unsafe delegate void DanteLargePacketModeChangedAction3([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);
	
	internal unsafe delegate void DanteLargePacketModeLostAction3([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);
	
	/// <summary>
	/// These public shapes carry the same arguments as the 3 forms, the boolean followed by the
	/// helper record's address.
	/// </summary>
	public unsafe delegate void DanteNodeRXRedundancyModeChangedActionStdCall([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);
	
	public unsafe delegate void DanteNodeRXRedundancyModeLostActionStdCall([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);
	
	public unsafe delegate void DanteTXRedundancyModeChangedActionStdCall([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);
	
	public unsafe delegate void DanteTXRedundancyModeLostActionStdCall([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);
	
	public unsafe delegate void DanteLargePacketModeChangedActionStdCall([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);
	
	public unsafe delegate void DanteLargePacketModeLostActionStdCall([MarshalAs(UnmanagedType.U1)] bool enabled, OmneoDanteNodeHelper* helper);

	[StructLayout(LayoutKind.Explicit, Size = 16)]
	public struct EventHandlerDelegate
	{
		public unsafe ref OcfHostInterfaceEventHelper.IEventHandler m_eventHandler
		{
			get
			{
				fixed (EventHandlerDelegate* ptr = &this)
				{
					// Offset 8 is where the shared IEventHandler sits; the leading 8 bytes have no
					// accessor.
					return ref Unsafe.AsRef<OcfHostInterfaceEventHelper.IEventHandler>((byte*)ptr + 8);
				}
			}
		}
	}
}
