/*
 * Supplies pointer-level helpers that a managed layer uses over native memory. They include range
 * algorithms (copy, fill, search, compare, rotate) on contiguous OmneoRstpPortStateInformation
 * arrays. They also include iterator arithmetic that reads an iterator's first 32-bit word as an
 * element address with a 28-byte stride, and fixed-offset accessors and teardown routines for
 * neighbor-discovery port, chassis, remote-port and statistics structures. GCHandle helpers keep a
 * managed firmware-manager event handler in a native slot so native callbacks can reach it; the
 * slot must be filled before raising or retargeting and freed once afterwards. The remaining
 * methods run a growable buffer of 240-byte remote-port records held as three words (start, end of
 * elements, end of reserved space), which appends, moves and size queries read and rewrite
 * directly.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.Expando;
using System.Runtime.Versioning;
using System.Security;
using std;
using RstpPortAllocator = std.lo;
using RstpPortIterator = std.lk;
using RstpPortConstIterator = std.li;
using RstpPortPlainIterator = std.lj;
using RstpPortCopyAllocator = std.lr;
using RemotePortStorage = std.mx;
using RemotePortVector = std.my;
using RemotePortAllocator = std.mz;
using RemotePortConstIterator = std.mt;
using RemotePortIterator = std.mv;

internal partial class Module1
{
	/// <summary>
	/// Calls gmp on the target slot with _V0 unless _Ptr is null. The flag num is set only after
	/// gmp returns, so the finally block reaches delete only when gmp throws, and the exception
	/// still propagates afterwards. The allocator argument is not read.
	/// </summary>
	internal static unsafe void ConstructAt(
		RstpPortAllocator* _Al,
		OmneoRstpPortStateInformation* _Ptr,
		OmneoRstpPortStateInformation* _V0)
	{
		OmneoRstpPortStateInformation* ptr = _Ptr;
		int num = 0;
		try
		{
			if (_Ptr == null)
			{
				num = 1;
			}
			else
			{
				gmp(_Ptr, _V0);
				num = 1;
			}
		}
		finally
		{
			if (num == 0)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Walks [_First, _Last) in step with _Dest, calling gmr on each destination/source pair, and
	/// returns the slot just past the last one written. With 3 elements and _Dest at d, the result
	/// is d+3. An empty range returns _Dest unchanged. The tag parameter only selects this
	/// overload.
	/// </summary>
	internal static unsafe OmneoRstpPortStateInformation* UninitializedCopyForward(
		OmneoRstpPortStateInformation* _First,
		OmneoRstpPortStateInformation* _Last,
		OmneoRstpPortStateInformation* _Dest,
		_Nonscalar_ptr_iterator_tag __unnamed003)
	{
		OmneoRstpPortStateInformation* result;
		if (_First != _Last)
		{
			do
			{
				gmr(_Dest, _First);
				_Dest++;
				_First++;
			}
			while (_First != _Last);
			result = _Dest;
		}
		else
		{
			result = _Dest;
		}
		return result;
	}

	/// <summary>
	/// Returns true for any pair of allocators, so no caller path can depend on two of them
	/// differing.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool AllocatorsEqual(
		RstpPortAllocator* A_0,
		RstpPortAllocator* A_1)
	{
		return true;
	}

	/// <summary>
	/// Exchanges the two pointer values held in the slots; the elements they point at are not
	/// touched.
	/// </summary>
	internal static unsafe void SwapPointers(OmneoRstpPortStateInformation** _Left, OmneoRstpPortStateInformation** _Right)
	{
		OmneoRstpPortStateInformation* ptr = *_Left;
		*_Left = *_Right;
		*_Right = ptr;
	}

	/// <summary>
	/// Forwards to cfa with a null fourth argument and a default tag, returning whatever position
	/// cfa yields.
	/// </summary>
	internal static unsafe OmneoRstpPortStateInformation* UninitializedCopyWithAllocator(
		OmneoRstpPortStateInformation* _First,
		OmneoRstpPortStateInformation* _Last,
		OmneoRstpPortStateInformation* _Dest,
		RstpPortCopyAllocator* _Al)
	{
		return cfa(_First, _Last, _Dest, _Al, null, default(_Nonscalar_ptr_iterator_tag));
	}

	internal static unsafe OmneoRstpPortStateInformation* UnwrapSource(OmneoRstpPortStateInformation* _Src)
	{
		return _Src;
	}

	/// <summary>
	/// Calls gmr on every element of [_First, _Last) with the same _Val source; an empty range does
	/// nothing.
	/// </summary>
	internal static unsafe void FillRange(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Last, OmneoRstpPortStateInformation* _Val)
	{
		if (_First != _Last)
		{
			do
			{
				gmr(_First, _Val);
				_First++;
			}
			while (_First != _Last);
		}
	}

	/// <summary>
	/// Steps _Last and _Dest back before each gmr call, so the last source element is written
	/// first. This order lets the destination overlap the source on its right side, as when opening
	/// a gap. Returns the lowest slot written: copying 3 elements to end pointer e returns e-3, and
	/// an empty range returns _Dest.
	/// </summary>
	internal static unsafe OmneoRstpPortStateInformation* CopyBackward(
		OmneoRstpPortStateInformation* _First,
		OmneoRstpPortStateInformation* _Last,
		OmneoRstpPortStateInformation* _Dest,
		_Nonscalar_ptr_iterator_tag __unnamed003)
	{
		OmneoRstpPortStateInformation* result;
		if (_First != _Last)
		{
			do
			{
				_Last--;
				_Dest--;
				gmr(_Dest, _Last);
			}
			while (_Last != _First);
			result = _Dest;
		}
		else
		{
			result = _Dest;
		}
		return result;
	}

	/// <summary>
	/// The iterator's first 32-bit word holds an element address. Adding _Off*28 moves it forward
	/// _Off elements of 28 bytes, so _Off 3 adds 84. Because _Off is unsigned, this overload cannot
	/// move backwards.
	/// </summary>
	internal static unsafe void AdvanceIteratorByUshort(RstpPortIterator* _Where, ushort _Off, random_access_iterator_tag __unnamed002)
	{
		*(int*)_Where = *(int*)_Where + _Off * 28;
	}

	/// <summary>
	/// Returns the first position in [_First, _Last) where gms(element, _Val) yields true, or _Last
	/// when none does. An empty range returns _First, which then equals _Last.
	/// </summary>
	internal static unsafe OmneoRstpPortStateInformation* FindFirstMatch(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Last, OmneoRstpPortStateInformation* _Val)
	{
		if (_First != _Last)
		{
			while (!gms(_First, _Val))
			{
				_First++;
				if (_First == _Last)
				{
					break;
				}
			}
		}
		return _First;
	}

	/// <summary>
	/// Overwrites the iterator's stored address with _Right and returns the same iterator so calls
	/// can be chained.
	/// </summary>
	internal static unsafe RstpPortIterator* SetIteratorPointer(RstpPortIterator* _Iter, OmneoRstpPortStateInformation* _Right)
	{
		*(OmneoRstpPortStateInformation**)_Iter = _Right;
		return _Iter;
	}

	/// <summary>
	/// Same search as FindFirstMatch: it stops at the first element for which gms reports true and
	/// returns _Last when the whole range fails.
	/// </summary>
	internal static unsafe OmneoRstpPortStateInformation* FindFirstMatchOrEnd(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Last, OmneoRstpPortStateInformation* _Val)
	{
		if (_First != _Last)
		{
			while (!gms(_First, _Val))
			{
				_First++;
				if (_First == _Last)
				{
					break;
				}
			}
		}
		return _First;
	}

	/// <summary>
	/// Stores _Right as the const iterator's address and returns that iterator.
	/// </summary>
	internal static unsafe RstpPortConstIterator* SetIteratorPointerLi(RstpPortConstIterator* _Iter, OmneoRstpPortStateInformation* _Right)
	{
		*(OmneoRstpPortStateInformation**)_Iter = _Right;
		return _Iter;
	}

	/// <summary>
	/// Same guarded construction as ConstructAt: delete runs on _Ptr only if gmp throws, and a null
	/// _Ptr skips construction.
	/// </summary>
	internal static unsafe void ConstructGuarded(RstpPortAllocator* t, OmneoRstpPortStateInformation* _Ptr, OmneoRstpPortStateInformation* _Val)
	{
		OmneoRstpPortStateInformation* ptr = _Ptr;
		int num = 0;
		try
		{
			if (_Ptr == null)
			{
				num = 1;
			}
			else
			{
				gmp(_Ptr, _Val);
				num = 1;
			}
		}
		finally
		{
			if (num == 0)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Writes the address into the iterator's first word; the previous value is discarded.
	/// </summary>
	internal static unsafe RstpPortConstIterator* AssignIteratorPointer(RstpPortConstIterator* t, OmneoRstpPortStateInformation* _Right)
	{
		*(OmneoRstpPortStateInformation**)t = _Right;
		return t;
	}

	/// <summary>
	/// Reads back the element address stored in the iterator's first word.
	/// </summary>
	internal static unsafe OmneoRstpPortStateInformation* GetIteratorPointer(RstpPortConstIterator* t)
	{
		return *(OmneoRstpPortStateInformation**)t;
	}

	internal static unsafe RstpPortIterator* AssignIteratorPointerLk(RstpPortIterator* t, OmneoRstpPortStateInformation* _Right)
	{
		*(OmneoRstpPortStateInformation**)t = _Right;
		return t;
	}

	internal static unsafe OmneoRstpPortStateInformation* GetIteratorPointerLk(RstpPortIterator* t)
	{
		return *(OmneoRstpPortStateInformation**)t;
	}

	/// <summary>
	/// Returns a default tag for any arguments; neither argument is read.
	/// </summary>
	internal static unsafe _Nonscalar_ptr_iterator_tag DefaultIteratorTag(RstpPortConstIterator* A_0, OmneoRstpPortStateInformation** A_1)
	{
		_Nonscalar_ptr_iterator_tag result = default(_Nonscalar_ptr_iterator_tag);
		return result;
	}

	/// <summary>
	/// Returns the tag pointer it was given; the iterator argument is not read.
	/// </summary>
	internal static unsafe random_access_iterator_tag* IdentityIteratorTag(random_access_iterator_tag* t, RstpPortPlainIterator* A_0)
	{
		return t;
	}

	/// <summary>
	/// Guarded construction through gmp, as in ConstructAt; on failure the finally block passes the
	/// slot to delete.
	/// </summary>
	internal static unsafe void ConstructInPlace(RstpPortAllocator* t, OmneoRstpPortStateInformation* _Ptr, OmneoRstpPortStateInformation* _V0)
	{
		OmneoRstpPortStateInformation* ptr = _Ptr;
		int num = 0;
		try
		{
			if (_Ptr == null)
			{
				num = 1;
			}
			else
			{
				gmp(_Ptr, _V0);
				num = 1;
			}
		}
		finally
		{
			if (num == 0)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Returns null for any argument; the argument is not read.
	/// </summary>
	internal static unsafe int* NullPointer(OmneoRstpPortStateInformation* A_0)
	{
		return null;
	}

	/// <summary>
	/// Rotates [_First, _Last) in place by following cycles, so the element at _Mid becomes the
	/// first. The first loop uses Euclid's algorithm to find the gcd of the total length and the
	/// left part's length, which is the number of independent cycles. The last two parameters are
	/// not read.
	/// </summary>
	internal static unsafe void RotateRange(
		OmneoRstpPortStateInformation* _First,
		OmneoRstpPortStateInformation* _Mid,
		OmneoRstpPortStateInformation* _Last,
		int* __unnamed003,
		OmneoRstpPortStateInformation* __unnamed004)
	{
		// num counts the elements before _Mid; each cycle steps by this amount.
		int num = (int)(_Mid - _First);
		int num3 = (int)(_Last - _First);
		int num4 = num3;
		int num5 = num;
		// For length 6 and _Mid at index 4: 6 % 4 = 2, then 4 % 2 = 0, leaving num4 = 2, so there
		// are two cycles. When num is 0 the loop is skipped and num4 stays equal to the full
		// length.
		if (num != 0)
		{
			do
			{
				int num6 = num4 % num5;
				num4 = num5;
				num5 = num6;

			} while (num5 != 0);
		}
		// A gcd equal to the whole length means _Mid sits at _First or at _Last, so nothing moves.
		// The lower bound also skips empty ranges.
		if (num4 < num3 && num4 > 0)
		{
			// Cycles start at _First + gcd and step down to _First + 1. Index gcd lies in the same
			// cycle as index 0, so each cycle is handled once.
			OmneoRstpPortStateInformation* ptr = _First + num4;
			do
			{
				OmneoRstpPortStateInformation* ptr2 = ptr;
				// The cycle's second position is num ahead, wrapping to _First when that step
				// lands exactly on _Last.
				OmneoRstpPortStateInformation* ptr3 = ((ptr + num != _Last) ? (ptr + num) : _First);
				do
				{
					// cfl is called on each consecutive pair of positions along the cycle. In the
					// length-6 example, the cycle from index 2 visits 2, 0 and 4 before returning
					// to 2.
					cfl(ptr2, ptr3);
					ptr2 = ptr3;
					// num8 is how many elements remain up to _Last. If the step does not fit, the
					// position wraps to _First + (num - num8); from index 4 with num 4 and 2 left,
					// it lands on index 2.
					int num8 = (int)(_Last - ptr3);
					OmneoRstpPortStateInformation* ptr4;
					if (num < num8)
					{
						ptr4 = ptr3 + num;
					}
					else
					{
						ptr4 = _First + (num - num8);
					}
					ptr3 = ptr4;
				}
				while (ptr3 != ptr);
				num4--;
				ptr--;
			}
			while (num4 > 0);
		}
	}

	/// <summary>
	/// Signed variant of the iterator advance, so a negative _Off moves back: -2 subtracts 56
	/// bytes.
	/// </summary>
	internal static unsafe void AdvanceIteratorByInt(RstpPortIterator* _Where, int _Off, random_access_iterator_tag __unnamed002)
	{
		*(int*)_Where = *(int*)_Where + _Off * 28;
	}

	internal static unsafe void ConstructChecked(RstpPortAllocator* t, OmneoRstpPortStateInformation* _Ptr, OmneoRstpPortStateInformation* _V0)
	{
		OmneoRstpPortStateInformation* ptr = _Ptr;
		int num = 0;
		try
		{
			if (_Ptr == null)
			{
				num = 1;
			}
			else
			{
				gmp(_Ptr, _V0);
				num = 1;
			}
		}
		finally
		{
			if (num == 0)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Returns the pointer-to-pointer unchanged.
	/// </summary>
	internal static unsafe OmneoRstpPortStateInformation** UnwrapPointerRef(OmneoRstpPortStateInformation** _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Compares [_First1, _Last1) element by element with the range at _First2 using gms and
	/// returns false at the first mismatch. The fixed distance num lets a single moving pointer
	/// address both ranges. An empty first range returns true without reading _First2, and the
	/// second range must hold at least as many elements.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool RangeEquals(
		OmneoRstpPortStateInformation* _First1,
		OmneoRstpPortStateInformation* _Last1,
		OmneoRstpPortStateInformation* _First2)
	{
		if (_First1 != _Last1)
		{
			int num = (int)(_First2 - _First1);
			do
			{
				if (!gms(_First1, _First1 + num))
				{
					return false;
				}
				_First1++;
			}
			while (_First1 != _Last1);
		}
		return true;
	}

	/// <summary>
	/// Subtracts the two stored addresses and divides by the 28-byte stride to get an element
	/// count. Addresses 84 bytes apart give 3, and a negative result means t lies before _Right.
	/// </summary>
	internal static unsafe int IteratorDifferenceLk(RstpPortIterator* t, RstpPortConstIterator* _Right)
	{
		return (int)(*(int*)((nint)t + (nint)0) - *(int*)((nint)_Right + (nint)0)) / 28;
	}

	/// <summary>
	/// Same element-count difference as IteratorDifferenceLk, taken between two const iterators.
	/// </summary>
	internal static unsafe int IteratorDifference(RstpPortConstIterator* t, RstpPortConstIterator* _Right)
	{
		return (int)(*(int*)((nint)t + (nint)0) - *(int*)((nint)_Right + (nint)0)) / 28;
	}

	/// <summary>
	/// Skips the rotation when either side of _Mid is empty, then returns where the element
	/// originally at _First ends up. For 6 elements with _Mid at index 4, that is _First + 2.
	/// </summary>
	internal static unsafe OmneoRstpPortStateInformation* RotateAndGetEnd(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Mid, OmneoRstpPortStateInformation* _Last)
	{
		if ((_First != _Mid) && (_Mid != _Last))
		{
			RotateRange(_First, _Mid, _Last, null, null);
		}
		return _First + (_Last - _Mid);
	}

	/// <summary>
	/// Passes both element pointers straight to cfl.
	/// </summary>
	internal static unsafe void SwapElements(OmneoRstpPortStateInformation* _Left, OmneoRstpPortStateInformation* _Right)
	{
		cfl(_Left, _Right);
	}

	/// <summary>
	/// Forwards the iterator pair, destination and allocator to cfo with a default tag and returns
	/// its result.
	/// </summary>
	internal static unsafe OmneoRstpPortStateInformation* UninitializedCopyIterators(
		RstpPortPlainIterator _First,
		RstpPortPlainIterator _Last,
		OmneoRstpPortStateInformation* _Dest,
		RstpPortCopyAllocator* _Al)
	{
		return cfo(_First, _Last, _Dest, _Al, default(_Nonscalar_ptr_iterator_tag));
	}

	internal static unsafe random_access_iterator_tag* IdentityDistanceTag(random_access_iterator_tag* t, OmneoRstpPortStateInformation** A_0)
	{
		return t;
	}

	/// <summary>
	/// Pointer subtraction here yields elements, not bytes, so a 56-byte span of 28-byte elements
	/// returns 2.
	/// </summary>
	internal static unsafe int CountElements(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Last)
	{
		return (int)(_Last - _First);
	}

	/// <summary>
	/// Moves the address held in the slot by _Off elements of 28 bytes, reading and writing it as a
	/// 32-bit word.
	/// </summary>
	internal static unsafe void AdvancePointer(OmneoRstpPortStateInformation** _Where, int _Off)
	{
		*(int*)_Where = *(int*)_Where + _Off * 28;
	}

	/// <summary>
	/// Returns a default tag; both arguments are unused.
	/// </summary>
	internal static unsafe _Nonscalar_ptr_iterator_tag DefaultTagForIterator(RstpPortPlainIterator* A_0, OmneoRstpPortStateInformation** A_1)
	{
		_Nonscalar_ptr_iterator_tag result = default(_Nonscalar_ptr_iterator_tag);
		return result;
	}

	/// <summary>
	/// Adds the element count of [_First, _Last) to *_Off instead of overwriting it, so repeated
	/// calls accumulate. For 5 elements and *_Off = 2, the result is 7.
	/// </summary>
	internal static unsafe void AddDistance(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Last, int* _Off, random_access_iterator_tag __unnamed003)
	{
		*_Off = *_Off + (int)(_Last - _First);
	}

	/// <summary>
	/// Same 28-byte-stride advance as AdvancePointer; the tag only selects the overload.
	/// </summary>
	internal static unsafe void AdvanceIteratorPointer(OmneoRstpPortStateInformation** _Where, int _Off, random_access_iterator_tag __unnamed002)
	{
		*(int*)_Where = *(int*)_Where + _Off * 28;
	}

	internal static unsafe OmneoRstpPortStateInformation* UnwrapElement(OmneoRstpPortStateInformation* _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Returns the element address stored in the plain iterator's first word.
	/// </summary>
	internal static unsafe OmneoRstpPortStateInformation* GetIteratorElement(RstpPortPlainIterator* t)
	{
		return *(OmneoRstpPortStateInformation**)t;
	}

	/// <summary>
	/// Advances the stored address by one 28-byte element and returns the same, updated iterator;
	/// no copy of the prior position is kept.
	/// </summary>
	internal static unsafe RstpPortPlainIterator* IncrementIteratorPostfix(RstpPortPlainIterator* t)
	{
		*(int*)t = (*(int*)t + 28);
		return t;
	}

	/// <summary>
	/// Moves the iterator one element forward in place and returns it.
	/// </summary>
	internal static unsafe RstpPortIterator* IncrementIteratorRef(RstpPortIterator* t)
	{
		*(int*)t = (*(int*)t + 28);
		return t;
	}

	/// <summary>
	/// Returns t; A_0 is not read.
	/// </summary>
	internal static unsafe OmneoDiagnosticsProxy* GetDiagnosticsProxy(OmneoDiagnosticsProxy* t, OmneoDiagnosticsProxy* A_0)
	{
		return t;
	}

	/// <summary>
	/// Returns t; A_0 is not read.
	/// </summary>
	internal static unsafe OmneoFirmwareManagerProxy* GetFirmwareManagerProxy(OmneoFirmwareManagerProxy* t, OmneoFirmwareManagerProxy* A_0)
	{
		return t;
	}

	/// <summary>
	/// Reads the handle slot 92 bytes into the native handler, resolves it to the managed handler
	/// and forwards every argument unchanged. The slot must already hold a live handle stored by
	/// StoreEventHandler.
	/// </summary>
	internal static unsafe void RaiseComponentVersionsChanged(
		OmneoFirmwareManagerNativeEventHandler* t,
		ushort sessionID,
		OcaBlob* context,
		uint emitterONo,
		OcaFirmwareManagerProxyVersionList* componentVersions,
		OcaPropertyChangeType changeType)
	{
		GetEventHandler((EventHandleSlot*)((nint)t + (nint)92)).InternalOnComponentVersionsChanged(sessionID, context, emitterONo, componentVersions, changeType);
	}

	/// <summary>
	/// Allocates a GCHandle for t, which keeps the managed handler reachable from native memory
	/// until FreeEventHandler runs. The handle's value is written into the slot; the slot's
	/// previous contents are overwritten without being read.
	/// </summary>
	internal static unsafe EventHandleSlot* StoreEventHandler(EventHandleSlot* @as, Ixdalin.Omneo.Events.OmneoFirmwareManagerEventHandler t)
	{
		IntPtr value = (nint)GCHandle.Alloc(t);
		*(void**)@as = value.ToPointer();
		return @as;
	}

	/// <summary>
	/// Frees the handle whose value the slot holds and then zeroes the slot. Converting a zero
	/// IntPtr to GCHandle throws InvalidOperationException, so this method, SetEventHandlerTarget
	/// and GetEventHandler all need a slot that still holds a handle.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal static unsafe void FreeEventHandler(EventHandleSlot* t)
	{
		IntPtr value = new IntPtr(*(int*)t);
		GCHandle gchandle = (GCHandle)value;
		gchandle.Free();
		*(int*)t = 0;
	}

	/// <summary>
	/// Points the existing handle at a different handler without allocating a new handle; the slot
	/// value stays the same.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal static unsafe EventHandleSlot* SetEventHandlerTarget(EventHandleSlot* @as, Ixdalin.Omneo.Events.OmneoFirmwareManagerEventHandler t)
	{
		IntPtr value = new IntPtr(*(int*)@as);
		GCHandle gchandle = (GCHandle)value;
		gchandle.Target = (object)t;
		return @as;
	}

	/// <summary>
	/// Returns the handle's Target cast to the firmware-manager handler type. The cast throws
	/// InvalidCastException if the target was set to some other type, and a null target comes back
	/// as null.
	/// </summary>
	[SecuritySafeCritical]
	internal static unsafe Ixdalin.Omneo.Events.OmneoFirmwareManagerEventHandler GetEventHandler(EventHandleSlot* t)
	{
		IntPtr value = new IntPtr(*(int*)t);
		GCHandle gchandle = (GCHandle)value;
		return (Ixdalin.Omneo.Events.OmneoFirmwareManagerEventHandler)gchandle.Target;
	}

	/// <summary>
	/// The subtype is the 32-bit value stored 4 bytes into the port identifier.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryPortIdSubType GetPortIdSubType(OmneoNeighborDiscoveryPortId* t)
	{
		return (OmneoNeighborDiscoveryPortIdSubType)(*(int*)((nint)t + (nint)4));
	}

	/// <summary>
	/// Returns the address of the string embedded at offset 8, not a copy of it.
	/// </summary>
	internal static unsafe OcaString* GetPortIdValue(OmneoNeighborDiscoveryPortId* t)
	{
		return (OcaString*)((nint)t + (nint)8);
	}

	/// <summary>
	/// Calls gph on the object and frees its memory only when bit 0 of A_0 is set (for example 1 or
	/// 3, but not 0 or 2). It returns t in both cases, so after a free the returned pointer must
	/// not be used.
	/// </summary>
	internal static unsafe void* DestroyPortId(OmneoNeighborDiscoveryPortId* t, uint A_0)
	{
		gph(t);
		if ((A_0 & 1u) != 0u)
		{
			delete((void*)t);
		}
		return t;
	}

	/// <summary>
	/// The local port embeds its port identifier at offset 4; the returned pointer shares the
	/// port's lifetime.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryPortId* GetLocalPortId(OmneoNeighborDiscoveryLocalPort* t)
	{
		return (OmneoNeighborDiscoveryPortId*)((nint)t + (nint)4);
	}

	/// <summary>
	/// Reads the single byte stored at offset 44.
	/// </summary>
	internal static unsafe byte GetLocalPortFlags(OmneoNeighborDiscoveryLocalPort* t)
	{
		return *(byte*)((nint)t + (nint)44);
	}

	/// <summary>
	/// The description string sits at offset 48 inside the local port.
	/// </summary>
	internal static unsafe OcaString* GetLocalPortDescription(OmneoNeighborDiscoveryLocalPort* t)
	{
		return (OcaString*)((nint)t + (nint)48);
	}

	/// <summary>
	/// Same teardown pattern as DestroyPortId, using gpy: bit 0 of A_0 decides whether delete runs.
	/// </summary>
	internal static unsafe void* DestroyLocalPort(OmneoNeighborDiscoveryLocalPort* t, uint A_0)
	{
		gpy(t);
		if ((A_0 & 1u) != 0u)
		{
			delete((void*)t);
		}
		return t;
	}

	/// <summary>
	/// The chassis identifier uses the same layout as the port identifier: a 32-bit subtype at 4
	/// and a string at 8.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryChassisIdSubType GetChassisIdSubType(OmneoNeighborDiscoveryChassisId* t)
	{
		return (OmneoNeighborDiscoveryChassisIdSubType)(*(int*)((nint)t + (nint)4));
	}

	internal static unsafe OcaString* GetChassisIdValue(OmneoNeighborDiscoveryChassisId* t)
	{
		return (OcaString*)((nint)t + (nint)8);
	}

	/// <summary>
	/// Calls gpg, then frees the memory only when bit 0 of A_0 is set.
	/// </summary>
	internal static unsafe void* DestroyChassisId(OmneoNeighborDiscoveryChassisId* t, uint A_0)
	{
		gpg(t);
		if ((A_0 & 1u) != 0u)
		{
			delete((void*)t);
		}
		return t;
	}

	/// <summary>
	/// Reads the 64-bit value at offset 8; the signed round-trip cast leaves its bits unchanged.
	/// </summary>
	internal static unsafe ulong GetRemoteIdentifier(OmneoNeighborDiscoveryRemotePort* t)
	{
		return (ulong)((long)(*(ulong*)((nint)t + (nint)8)));
	}

	internal static unsafe OmneoNeighborDiscoveryProtocolType* GetRemoteProtocolType(OmneoNeighborDiscoveryRemotePort* t)
	{
		return (OmneoNeighborDiscoveryProtocolType*)((nint)t + (nint)16);
	}

	/// <summary>
	/// The remote port embeds two 40-byte-apart port identifiers, at offsets 20 and 100, with the
	/// chassis identifier at 60 between them. The three strings that follow sit 32 bytes apart, at
	/// 140, 172 and 204.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryPortId* GetRemotePortId(OmneoNeighborDiscoveryRemotePort* t)
	{
		return (OmneoNeighborDiscoveryPortId*)((nint)t + (nint)20);
	}

	internal static unsafe OmneoNeighborDiscoveryChassisId* GetRemoteChassisId(OmneoNeighborDiscoveryRemotePort* t)
	{
		return (OmneoNeighborDiscoveryChassisId*)((nint)t + (nint)60);
	}

	internal static unsafe OmneoNeighborDiscoveryPortId* GetRemoteSecondaryPortId(OmneoNeighborDiscoveryRemotePort* t)
	{
		return (OmneoNeighborDiscoveryPortId*)((nint)t + (nint)100);
	}

	internal static unsafe OcaString* GetRemotePortDescription(OmneoNeighborDiscoveryRemotePort* t)
	{
		return (OcaString*)((nint)t + (nint)140);
	}

	internal static unsafe OcaString* GetRemoteSystemName(OmneoNeighborDiscoveryRemotePort* t)
	{
		return (OcaString*)((nint)t + (nint)172);
	}

	internal static unsafe OcaString* GetRemoteSystemDescription(OmneoNeighborDiscoveryRemotePort* t)
	{
		return (OcaString*)((nint)t + (nint)204);
	}

	/// <summary>
	/// Same teardown pattern using gpk; the record occupies 240 bytes, the stride used by the
	/// vector helpers below.
	/// </summary>
	internal static unsafe void* DestroyRemotePort(OmneoNeighborDiscoveryRemotePort* t, uint A_0)
	{
		gpk(t);
		if ((A_0 & 1u) != 0u)
		{
			delete((void*)t);
		}
		return t;
	}

	/// <summary>
	/// Zeroes the three 32-bit words, leaving the storage with no buffer.
	/// </summary>
	internal static unsafe void ClearPointers(RemotePortStorage* t)
	{
		*(int*)t = 0;
		*(int*)((nint)t + (nint)4) = 0;
		*(int*)((nint)t + (nint)8) = 0;
	}

	/// <summary>
	/// The changed local port is embedded 4 bytes into the event data.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryLocalPort* GetChangedLocalPort(OmneoNeighborsChangedEventData* t)
	{
		return (OmneoNeighborDiscoveryLocalPort*)((nint)t + 4);
	}

	/// <summary>
	/// The neighbor list starts at offset 84 of the event data.
	/// </summary>
	internal static unsafe NativeRemotePortList* GetChangedNeighborList(OmneoNeighborsChangedEventData* t)
	{
		return (NativeRemotePortList*)((nint)t + (nint)84);
	}

	/// <summary>
	/// Runs gpf on both handlers viewed as the helper interface type, then copies the 32-bit word
	/// at offset 4 from A_0 into t, and returns t.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryAgent.OmneoNeighborDiscoveryNotificationEventHandler* AssignNotificationHandler(OmneoNeighborDiscoveryAgent.OmneoNeighborDiscoveryNotificationEventHandler* t, OmneoNeighborDiscoveryAgent.OmneoNeighborDiscoveryNotificationEventHandler* A_0)
	{
		gpf((OmneoNeighborDiscoveryHelper.IOmneoNeighborDiscoveryNotificationEventHandler*)t, (OmneoNeighborDiscoveryHelper.IOmneoNeighborDiscoveryNotificationEventHandler*)A_0);
		*(int*)((nint)t + (nint)4) = *(int*)((nint)A_0 + (nint)4);
		return t;
	}

	/// <summary>
	/// The seven counters are consecutive 32-bit values at offsets 4 through 28; the int round-trip
	/// cast preserves every bit.
	/// </summary>
	internal static unsafe uint GetNeighborStatCount1(OmneoNeighborDiscoveryProtocolStatistics* t)
	{
		return (uint)((int)(*(uint*)((nint)t + (nint)4)));
	}

	internal static unsafe uint GetNeighborStatCount2(OmneoNeighborDiscoveryProtocolStatistics* t)
	{
		return (uint)((int)(*(uint*)((nint)t + (nint)8)));
	}

	internal static unsafe uint GetNeighborStatCount3(OmneoNeighborDiscoveryProtocolStatistics* t)
	{
		return (uint)((int)(*(uint*)((nint)t + (nint)12)));
	}

	internal static unsafe uint GetNeighborStatCount4(OmneoNeighborDiscoveryProtocolStatistics* t)
	{
		return (uint)((int)(*(uint*)((nint)t + (nint)16)));
	}

	internal static unsafe uint GetNeighborStatCount5(OmneoNeighborDiscoveryProtocolStatistics* t)
	{
		return (uint)((int)(*(uint*)((nint)t + (nint)20)));
	}

	internal static unsafe uint GetNeighborStatCount6(OmneoNeighborDiscoveryProtocolStatistics* t)
	{
		return (uint)((int)(*(uint*)((nint)t + (nint)24)));
	}

	internal static unsafe uint GetNeighborStatCount7(OmneoNeighborDiscoveryProtocolStatistics* t)
	{
		return (uint)((int)(*(uint*)((nint)t + (nint)28)));
	}

	/// <summary>
	/// The vector is three 32-bit words: offset 0 holds the buffer start, offset 4 the end of the
	/// stored elements and offset 8 the end of the reserved space, in 240-byte records. Zeroing all
	/// three gives an empty vector with no buffer.
	/// </summary>
	internal static unsafe RemotePortVector* InitializeVector(RemotePortVector* t)
	{
		*(int*)t = 0;
		*(int*)((nint)t + (nint)4) = 0;
		*(int*)((nint)t + (nint)8) = 0;
		return t;
	}

	/// <summary>
	/// The allocator argument is not read; the result matches InitializeVector.
	/// </summary>
	internal static unsafe RemotePortVector* InitializeVector(RemotePortVector* t, RemotePortAllocator* _Al)
	{
		*(int*)t = 0;
		*(int*)((nint)t + (nint)4) = 0;
		*(int*)((nint)t + (nint)8) = 0;
		return t;
	}

	/// <summary>
	/// The three words are zeroed first so that cki starts from an empty vector.
	/// </summary>
	internal static unsafe RemotePortVector* InitializeVectorWithCount(RemotePortVector* t, uint _Count)
	{
		*(int*)t = 0;
		*(int*)((nint)t + (nint)4) = 0;
		*(int*)((nint)t + (nint)8) = 0;
		cki(t, _Count);
		return t;
	}

	/// <summary>
	/// Zeroes the vector and then hands the count and source record to cjm.
	/// </summary>
	internal static unsafe RemotePortVector* InitializeVectorWithValue(RemotePortVector* t, uint _Count, OmneoNeighborDiscoveryRemotePort* _Val)
	{
		*(int*)t = 0;
		*(int*)((nint)t + (nint)4) = 0;
		*(int*)((nint)t + (nint)8) = 0;
		cjm(t, _Count, _Val);
		return t;
	}

	/// <summary>
	/// Same as InitializeVectorWithValue; _Al is not read.
	/// </summary>
	internal static unsafe RemotePortVector* InitializeVectorWithValueAlloc(RemotePortVector* t, uint _Count, OmneoNeighborDiscoveryRemotePort* _Val, RemotePortAllocator* _Al)
	{
		*(int*)t = 0;
		*(int*)((nint)t + (nint)4) = 0;
		*(int*)((nint)t + (nint)8) = 0;
		cjm(t, _Count, _Val);
		return t;
	}

	/// <summary>
	/// Takes over _Right's buffer through MoveAssignVector, leaving _Right as three zero words; no
	/// records are duplicated.
	/// </summary>
	internal static unsafe RemotePortVector* CopyConstructVector(RemotePortVector* t, RemotePortVector* _Right)
	{
		*(int*)t = 0;
		*(int*)((nint)t + (nint)4) = 0;
		*(int*)((nint)t + (nint)8) = 0;
		MoveAssignVector(t, _Right);
		return t;
	}

	/// <summary>
	/// Same transfer as CopyConstructVector; _Al is not read.
	/// </summary>
	internal static unsafe RemotePortVector* CopyConstructVectorAlloc(RemotePortVector* t, RemotePortVector* _Right, RemotePortAllocator* _Al)
	{
		*(int*)t = 0;
		*(int*)((nint)t + (nint)4) = 0;
		*(int*)((nint)t + (nint)8) = 0;
		MoveAssignVector(t, _Right);
		return t;
	}

	/// <summary>
	/// The self-check stops the vector from handing its buffer to itself and then zeroing it. cle
	/// runs on t before the transfer, so the old contents are dealt with before they are
	/// overwritten.
	/// </summary>
	internal static unsafe RemotePortVector* AssignVector(RemotePortVector* t, RemotePortVector* _Right)
	{
		if (t != _Right)
		{
			cle(t);
			MoveAssignVector(t, _Right);
		}
		return t;
	}

	/// <summary>
	/// Transfers the container base first, then copies the three words and zeroes _Right, so only
	/// one vector refers to the buffer afterwards. Any buffer t held before is overwritten, which
	/// is why AssignVector calls cle first.
	/// </summary>
	internal static unsafe void MoveAssignVector(RemotePortVector* t, RemotePortVector* _Right)
	{
		TransferContainerBase((_Container_base0*)t, (_Container_base0*)_Right);
		*(int*)t = *(int*)_Right;
		*(int*)((nint)t + (nint)4) = *(int*)((nint)_Right + (nint)4);
		*(int*)((nint)t + (nint)8) = *(int*)((nint)_Right + (nint)8);
		*(int*)_Right = 0;
		*(int*)((nint)_Right + (nint)4) = 0;
		*(int*)((nint)_Right + (nint)8) = 0;
	}

	/// <summary>
	/// Appends a copy of *_Val at the end. When offset 8 equals offset 4 there is no spare slot, so
	/// cld is called with 1 before construction.
	/// </summary>
	internal static unsafe void InsertPort(RemotePortVector* t, OmneoNeighborDiscoveryRemotePort* _Val)
	{
		OmneoNeighborDiscoveryRemotePort* ptr = *(OmneoNeighborDiscoveryRemotePort**)((nint)t + (nint)4);
		// When _Val points into the vector's own elements, its index is saved before cld because
		// growth may move the buffer, and the source is rebuilt from the new start. For example,
		// _Val at start + 2 gives num = 2, and the source becomes the new start + 2.
		if ((_Val < ptr) && (*(OmneoNeighborDiscoveryRemotePort**)t <= _Val))
		{
			long num = _Val - *(OmneoNeighborDiscoveryRemotePort**)t;
			if (*(int*)((nint)t + (nint)8) == (int)ptr)
			{
				cld(t, 1u);
			}
			OmneoNeighborDiscoveryRemotePort* ptr2 = *(OmneoNeighborDiscoveryRemotePort**)t + num;
			OmneoNeighborDiscoveryRemotePort* ptr3 = *(OmneoNeighborDiscoveryRemotePort**)((nint)t + (nint)4);
			OmneoNeighborDiscoveryRemotePort* ptr4 = ptr3;
			int num2 = 0;
			// ConstructRemotePort builds the record in the first spare slot. The finally block
			// passes that slot to delete only if construction throws, and the end word advances by
			// 240 only after success.
			try
			{
				if (ptr3 == null)
				{
					num2 = 1;
				}
				else
				{
					ConstructRemotePort(ptr3, ptr2);
					num2 = 1;
				}
			}
			finally
			{
				if (num2 == 0)
				{
					delete((void*)ptr4, (void*)ptr3);
				}
			}
			*(int*)((nint)t + (nint)4) = *(int*)((nint)t + (nint)4) + 240;
		}
		else
		{
			// For a source outside the buffer no index is needed, since growth cannot move it.
			if (*(int*)((nint)t + (nint)8) == (int)ptr)
			{
				cld(t, 1u);
			}
			OmneoNeighborDiscoveryRemotePort* ptr5 = *(OmneoNeighborDiscoveryRemotePort**)((nint)t + (nint)4);
			OmneoNeighborDiscoveryRemotePort* ptr6 = ptr5;
			int num2 = 0;
			try
			{
				if (ptr5 == null)
				{
					num2 = 1;
				}
				else
				{
					ConstructRemotePort(ptr5, _Val);
					num2 = 1;
				}
			}
			finally
			{
				if (num2 == 0)
				{
					delete((void*)ptr6, (void*)ptr5);
				}
			}
			*(int*)((nint)t + (nint)4) = *(int*)((nint)t + (nint)4) + 240;
		}
	}

	internal static unsafe RemotePortIterator* InsertPortAt(
		RemotePortVector* t,
		RemotePortIterator* @as,
		RemotePortConstIterator _Where,
		OmneoNeighborDiscoveryRemotePort* _Val)
	{
		cpz(t, @as, _Where, _Val);
		return @as;
	}

	/// <summary>
	/// Appends one record built by the one-argument ConstructRemotePort, growing through cld when
	/// no spare slot is left, then moves the end word forward by 240. No record is removed.
	/// </summary>
	internal static unsafe void RemoveLastPort(RemotePortVector* t)
	{
		if (*(int*)((nint)t + (nint)8) == *(int*)((nint)t + (nint)4))
		{
			cld(t, 1u);
		}
		OmneoNeighborDiscoveryRemotePort* ptr = *(OmneoNeighborDiscoveryRemotePort**)((nint)t + (nint)4);
		OmneoNeighborDiscoveryRemotePort* ptr2 = ptr;
		int num = 0;
		try
		{
			if (ptr == null)
			{
				num = 1;
			}
			else
			{
				ConstructRemotePort(ptr);
				num = 1;
			}
		}
		finally
		{
			if (num == 0)
			{
				delete((void*)ptr2, (void*)ptr);
			}
		}
		*(int*)((nint)t + (nint)4) = *(int*)((nint)t + (nint)4) + 240;
	}

	/// <summary>
	/// Passes the vector to cle.
	/// </summary>
	internal static unsafe void ClearPorts(RemotePortVector* t)
	{
		cle(t);
	}

	/// <summary>
	/// Divides the reserved byte span (offset 8 minus start) by 240; a 2400-byte buffer gives 10.
	/// </summary>
	internal static unsafe uint GetCapacity(RemotePortVector* t)
	{
		return (uint)((*(int*)((nint)t + (nint)8) - *(int*)t) / 240);
	}

	/// <summary>
	/// Returns the spare slots, (offset 8 minus offset 4) / 240, rather than the stored count,
	/// which GetSizeCount gives.
	/// </summary>
	internal static unsafe uint GetSize(RemotePortVector* t)
	{
		return (uint)((*(int*)((nint)t + (nint)8) - *(int*)((nint)t + (nint)4)) / 240);
	}

	/// <summary>
	/// Returns 1 while spare room remains and 0 once the elements reach the end of the reserved
	/// space; this is the same test the append methods use before growing.
	/// </summary>
	internal static unsafe uint HasElements(RemotePortVector* t)
	{
		int num;
		if (*(int*)((nint)t + (nint)8) == *(int*)((nint)t + (nint)4))
		{
			num = 0;
		}
		else
		{
			num = 1;
		}
		return (uint)num;
	}

	/// <summary>
	/// Copies the buffer start into the iterator; the iterator is only valid until the buffer
	/// moves.
	/// </summary>
	internal static unsafe RemotePortIterator* GetBeginIterator(RemotePortVector* t, RemotePortIterator* @as)
	{
		*(int*)@as = *(int*)t;
		return @as;
	}

	internal static unsafe RemotePortConstIterator* GetBeginIteratorRaw(RemotePortVector* t, RemotePortConstIterator* @as)
	{
		*(int*)@as = *(int*)t;
		return @as;
	}

	/// <summary>
	/// Copies the end-of-elements word, one past the last record.
	/// </summary>
	internal static unsafe RemotePortIterator* GetEndIterator(RemotePortVector* t, RemotePortIterator* @as)
	{
		*(int*)@as = *(int*)((nint)t + (nint)4);
		return @as;
	}

	internal static unsafe RemotePortConstIterator* GetEndIteratorRaw(RemotePortVector* t, RemotePortConstIterator* @as)
	{
		*(int*)@as = *(int*)((nint)t + (nint)4);
		return @as;
	}

	internal static unsafe RemotePortConstIterator* GetBeginPointer(RemotePortVector* t, RemotePortConstIterator* @as)
	{
		*(int*)@as = *(int*)t;
		return @as;
	}

	internal static unsafe RemotePortConstIterator* GetEndPointer(RemotePortVector* t, RemotePortConstIterator* @as)
	{
		*(int*)@as = *(int*)((nint)t + (nint)4);
		return @as;
	}

	/// <summary>
	/// Does nothing when there is no spare room. Otherwise an empty vector goes to cle, and a
	/// non-empty one calls clc with its element count, so 720 bytes of records gives 3.
	/// </summary>
	internal static unsafe void ShrinkToFit(RemotePortVector* t)
	{
		uint num = (uint)(*(int*)((nint)t + (nint)4));
		if (*(int*)((nint)t + (nint)8) != (int)num)
		{
			uint num2 = (uint)(*(int*)t);
			if (num2 == num)
			{
				cle(t);
			}
			else
			{
				clc(t, (uint)((int)(num - num2) / 240));
			}
		}
	}

	/// <summary>
	/// Element count: (offset 4 minus start) / 240.
	/// </summary>
	internal static unsafe uint GetSizeCount(RemotePortVector* t)
	{
		return (uint)((*(int*)((nint)t + (nint)4) - *(int*)t) / 240);
	}

	/// <summary>
	/// 17895697 × 240 = 4294967280, the largest multiple of 240 that fits in an unsigned 32-bit
	/// value. It is therefore the most 240-byte records a 32-bit byte count can describe.
	/// </summary>
	internal static unsafe uint GetMaxSize(RemotePortVector* t)
	{
		return 17895697u;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsEmpty(RemotePortVector* t)
	{
		// True when the start and end-of-elements words match, including a vector with no buffer.
		return *(int*)t == *(int*)((nint)t + (nint)4);
	}

	internal static unsafe RemotePortAllocator* GetAllocator(RemotePortVector* t, RemotePortAllocator* @as)
	{
		return @as;
	}

	/// <summary>
	/// Pointer arithmetic steps by whole records, so _Pos 2 lands 480 bytes past the start. There
	/// is no range check, so _Pos must be below GetSizeCount.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryRemotePort* GetPortAt(RemotePortVector* t, uint _Pos)
	{
		return *(OmneoNeighborDiscoveryRemotePort**)t + _Pos;
	}

	internal static unsafe OmneoNeighborDiscoveryRemotePort* GetPortAtIndex(RemotePortVector* t, uint _Pos)
	{
		return *(OmneoNeighborDiscoveryRemotePort**)t + _Pos;
	}

	/// <summary>
	/// Returns the buffer start, which is null for a freshly zeroed vector.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryRemotePort* GetBufferBegin(RemotePortVector* t)
	{
		return *(OmneoNeighborDiscoveryRemotePort**)t;
	}

	internal static unsafe OmneoNeighborDiscoveryRemotePort* GetBufferBeginRaw(RemotePortVector* t)
	{
		return *(OmneoNeighborDiscoveryRemotePort**)t;
	}

	internal static unsafe OmneoNeighborDiscoveryRemotePort* GetBufferStart(RemotePortVector* t)
	{
		return *(OmneoNeighborDiscoveryRemotePort**)t;
	}

	internal static unsafe OmneoNeighborDiscoveryRemotePort* GetBufferStartRaw(RemotePortVector* t)
	{
		return *(OmneoNeighborDiscoveryRemotePort**)t;
	}

	/// <summary>
	/// Same append logic as InsertPort, including saving the source index when _Val lies inside the
	/// vector, since cld may move the buffer.
	/// </summary>
	internal static unsafe void PushBackPort(RemotePortVector* t, OmneoNeighborDiscoveryRemotePort* _Val)
	{
		OmneoNeighborDiscoveryRemotePort* ptr = *(OmneoNeighborDiscoveryRemotePort**)((nint)t + (nint)4);
		if ((_Val < ptr) && (*(OmneoNeighborDiscoveryRemotePort**)t <= _Val))
		{
			long num = _Val - *(OmneoNeighborDiscoveryRemotePort**)t;
			if (*(int*)((nint)t + (nint)8) == (int)ptr)
			{
				cld(t, 1u);
			}
			OmneoNeighborDiscoveryRemotePort* ptr2 = *(OmneoNeighborDiscoveryRemotePort**)t + num;
			OmneoNeighborDiscoveryRemotePort* ptr3 = *(OmneoNeighborDiscoveryRemotePort**)((nint)t + (nint)4);
			OmneoNeighborDiscoveryRemotePort* ptr4 = ptr3;
			int num2 = 0;
			try
			{
				if (ptr3 == null)
				{
					num2 = 1;
				}
				else
				{
					ConstructRemotePort(ptr3, ptr2);
					num2 = 1;
				}
			}
			finally
			{
				if (num2 == 0)
				{
					delete((void*)ptr4, (void*)ptr3);
				}
			}
			*(int*)((nint)t + (nint)4) = *(int*)((nint)t + (nint)4) + 240;
		}
		else
		{
			if (*(int*)((nint)t + (nint)8) == (int)ptr)
			{
				cld(t, 1u);
			}
			OmneoNeighborDiscoveryRemotePort* ptr5 = *(OmneoNeighborDiscoveryRemotePort**)((nint)t + (nint)4);
			OmneoNeighborDiscoveryRemotePort* ptr6 = ptr5;
			int num2 = 0;
			try
			{
				if (ptr5 == null)
				{
					num2 = 1;
				}
				else
				{
					ConstructRemotePort(ptr5, _Val);
					num2 = 1;
				}
			}
			finally
			{
				if (num2 == 0)
				{
					delete((void*)ptr6, (void*)ptr5);
				}
			}
			*(int*)((nint)t + (nint)4) = *(int*)((nint)t + (nint)4) + 240;
		}
	}

	/// <summary>
	/// Hands the count and source record to ckx.
	/// </summary>
	internal static unsafe void InsertPorts(RemotePortVector* t, uint _Count, OmneoNeighborDiscoveryRemotePort* _Val)
	{
		ckx(t, _Count, _Val);
	}

	internal static unsafe RemotePortIterator* EmplacePortAt(RemotePortVector* t, RemotePortIterator* @as, RemotePortConstIterator _Where, OmneoNeighborDiscoveryRemotePort* _Val)
	{
		clf(t, @as, _Where, 1u, _Val);
		return @as;
	}
}
