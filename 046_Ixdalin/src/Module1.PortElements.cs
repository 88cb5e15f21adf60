/*
 * Gives the native interop layer raw helpers for fixed-layout data: arrays of 240-byte remote-port
 * records, local-port records, neighbor-discovery event forwarding, and field access into flow,
 * security and container structures. Iterators and pointer slots keep an element address as a
 * 32-bit int in their first four bytes. Every step, distance and advance is converted between
 * element counts and bytes with the 240-byte stride. Native event callbacks find their managed
 * handler through a GCHandle kept at byte 92 of the native handler. Those slots must be filled by
 * InitGcHandleSlot before any event arrives and released by FreeGcHandleSlot afterward.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using Ixdalin.Omneo.NeighborDiscovery.Events;
using std;

internal partial class Module1
{
	/// <summary>
	/// Copy-constructs a remote port into the storage at _Ptr and does nothing when _Ptr is null.
	/// If ConstructRemotePort throws, flag stays false, so the finally block calls the two-argument
	/// delete for that storage while the exception keeps propagating. When construction succeeds,
	/// delete is skipped. The allocator argument is never read.
	/// </summary>
	internal static unsafe void ConstructRemotePortCopy(RemotePortAllocator* _Al, OmneoNeighborDiscoveryRemotePort* _Ptr, OmneoNeighborDiscoveryRemotePort* _V0)
	{
		OmneoNeighborDiscoveryRemotePort* ptr = _Ptr;
		bool flag = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructRemotePort(_Ptr, _V0);
			}
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				delete(ptr, _Ptr);
			}
		}
	}

	/// <summary>
	/// Assigns each element of [_First, _Last) onto the existing elements from _Dest forward, in
	/// order, stepping 240 bytes per element. It returns the end of the written range, so three
	/// source elements starting at byte address D end at D + 720. An empty range returns _Dest
	/// unchanged.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryRemotePort* CopyRemoteRangeAlt(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Dest, _Nonscalar_ptr_iterator_tag _Tag)
	{
		if (_First != _Last)
		{
			do
			{
				AssignRemotePort(_Dest, _First);
				_Dest = (OmneoNeighborDiscoveryRemotePort*)((byte*)_Dest + 240);
				_First = (OmneoNeighborDiscoveryRemotePort*)((byte*)_First + 240);
			}
			while (_First != _Last);
		}
		return _Dest;
	}

	/// <summary>
	/// Reports every pair of allocators as equal, without reading either one, so callers that
	/// branch on allocator equality always take the equal path.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool RemotePortAllocatorsEqual(RemotePortAllocator* _Left, RemotePortAllocator* _Right)
	{
		return true;
	}

	internal static unsafe void SwapRemotePortPointers(OmneoNeighborDiscoveryRemotePort** _Left, OmneoNeighborDiscoveryRemotePort** _Right)
	{
		OmneoNeighborDiscoveryRemotePort* v = *_Left;
		*_Left = *_Right;
		*_Right = v;
	}

	/// <summary>
	/// Passes a default iterator tag and a literal 0 to UninitializedMoveRemotePortsCore and
	/// returns that call's result unchanged.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryRemotePort* UninitializedMoveRemotePorts(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Dest, RemotePortAllocatorWrapper* _Al)
	{
		_Nonscalar_ptr_iterator_tag _Ignored = default(_Nonscalar_ptr_iterator_tag);
		return UninitializedMoveRemotePortsCore(_First, _Last, _Dest, _Al, 0, _Ignored);
	}

	internal static unsafe OmneoNeighborDiscoveryRemotePort* AddressOfRemotePort(OmneoNeighborDiscoveryRemotePort* _Src)
	{
		return _Src;
	}

	/// <summary>
	/// Assigns *_Val over every element of [_First, _Last) in place. An empty range writes nothing.
	/// _Val is read again on each step, so it should not point into the range being filled.
	/// </summary>
	internal static unsafe void FillRemotePorts(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Val)
	{
		if (_First != _Last)
		{
			do
			{
				AssignRemotePort(_First, _Val);
				_First = (OmneoNeighborDiscoveryRemotePort*)((byte*)_First + 240);
			}
			while (_First != _Last);
		}
	}

	/// <summary>
	/// Copies [_First, _Last) to the range that ends at _Dest, starting from the last element and
	/// moving backward. When the destination lies to the right of an overlapping source, each
	/// source element is read before it can be overwritten. The return value is the start of the
	/// written range: two elements ending at byte address D give D - 480.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryRemotePort* CopyRemoteRangeBackwards(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Dest, _Nonscalar_ptr_iterator_tag _Tag)
	{
		if (_First != _Last)
		{
			do
			{
				_Last = (OmneoNeighborDiscoveryRemotePort*)((byte*)_Last - 240);
				_Dest = (OmneoNeighborDiscoveryRemotePort*)((byte*)_Dest - 240);
				AssignRemotePort(_Dest, _Last);
			}
			while (_Last != _First);
		}
		return _Dest;
	}

	/// <summary>
	/// Moves the iterator's stored address forward by _Off whole elements. _Off is widened to int
	/// before multiplying, so _Off = 3 adds 720 bytes. There is no bounds check.
	/// </summary>
	internal static unsafe void AdvanceRemoteIteratorUInt16(RemotePortIterator* _Where, ushort _Off, random_access_iterator_tag _Tag)
	{
		int num = *(int*)_Where;
		num += _Off * 240;
		*(int*)_Where = num;
	}

	/// <summary>
	/// Performs a linear search with RemotePortEquals and returns the first matching element, or
	/// _Last if none matches. An empty range returns _First, which equals _Last.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryRemotePort* FindRemotePort(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Val)
	{
		if (_First != _Last)
		{
			while (!RemotePortEquals(_First, _Val))
			{
				_First = (OmneoNeighborDiscoveryRemotePort*)((byte*)_First + 240);
				if (_First == _Last)
				{
					break;
				}
			}
		}
		return _First;
	}

	/// <summary>
	/// Stores the element address as a 32-bit int in the iterator's first word and returns the same
	/// iterator, which allows chained calls.
	/// </summary>
	internal static unsafe RemotePortIterator* RebindRemoteIterator(RemotePortIterator* _Iter, OmneoNeighborDiscoveryRemotePort* _Right)
	{
		*(int*)_Iter = (int)_Right;
		return _Iter;
	}

	/// <summary>
	/// Does the same search as FindRemotePort: it returns the first element equal to *_Val, or
	/// _Last when there is no match or the range is empty.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryRemotePort* FindRemotePortConst(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Val)
	{
		if (_First != _Last)
		{
			while (!RemotePortEquals(_First, _Val))
			{
				_First = (OmneoNeighborDiscoveryRemotePort*)((byte*)_First + 240);
				if (_First == _Last)
				{
					break;
				}
			}
		}
		return _First;
	}

	internal static unsafe RemotePortConstIterator* RebindRemoteIterator(RemotePortConstIterator* _Iter, OmneoNeighborDiscoveryRemotePort* _Right)
	{
		*(int*)_Iter = (int)_Right;
		return _Iter;
	}

	internal static unsafe OmneoNeighborDiscoveryLocalPort* ForwardLocalPort(OmneoNeighborDiscoveryLocalPort* _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Constructs a local port at _Ptr from _V0 with the same rules as the remote version. A null
	/// target is skipped, and if ConstructLocalPort throws, the two-argument delete runs on the
	/// storage before the exception leaves.
	/// </summary>
	internal static unsafe void ConstructLocalPortCopy(LocalPortAllocator* _Al, OmneoNeighborDiscoveryLocalPort* _Ptr, OmneoNeighborDiscoveryLocalPort* _V0)
	{
		OmneoNeighborDiscoveryLocalPort* ptr = _Ptr;
		bool flag = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructLocalPort(_Ptr, _V0);
			}
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				delete(ptr, _Ptr);
			}
		}
	}

	internal static unsafe OmneoNeighborDiscoveryLocalPort* AddressOfLocalPort(OmneoNeighborDiscoveryLocalPort* _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Builds the element at _Ptr through ConstructLocalPort, the same call the copy variant uses.
	/// The same null check and delete-on-failure rule apply.
	/// </summary>
	internal static unsafe void ConstructLocalPortMove(LocalPortAllocator* _Al, OmneoNeighborDiscoveryLocalPort* _Ptr, OmneoNeighborDiscoveryLocalPort* _V0)
	{
		OmneoNeighborDiscoveryLocalPort* ptr = _Ptr;
		bool flag = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructLocalPort(_Ptr, _V0);
			}
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				delete(ptr, _Ptr);
			}
		}
	}

	internal static unsafe _Nonscalar_ptr_iterator_tag GetLocalPortIteratorCategory(OmneoNeighborDiscoveryLocalPort* _First, OmneoNeighborDiscoveryLocalPort* _Last)
	{
		_Nonscalar_ptr_iterator_tag result = default(_Nonscalar_ptr_iterator_tag);
		return result;
	}

	/// <summary>
	/// Passes a default iterator tag and a literal 0 to UninitializedMoveLocalPortsCore and returns
	/// that call's result unchanged.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryLocalPort* UninitializedMoveLocalPorts(OmneoNeighborDiscoveryLocalPort* _First, OmneoNeighborDiscoveryLocalPort* _Last, OmneoNeighborDiscoveryLocalPort* _Dest, LocalPortAllocatorWrapper* _Al)
	{
		_Nonscalar_ptr_iterator_tag _Ignored = default(_Nonscalar_ptr_iterator_tag);
		return UninitializedMoveLocalPortsCore(_First, _Last, _Dest, _Al, 0, _Ignored);
	}

	internal static unsafe void DestroyRemoteElement(RemotePortAllocator* _Al, OmneoNeighborDiscoveryRemotePort* _Ptr, OmneoNeighborDiscoveryRemotePort* _Val)
	{
		OmneoNeighborDiscoveryRemotePort* ptr = _Ptr;
		bool flag = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructRemotePort(_Ptr, _Val);
			}
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				delete(ptr, _Ptr);
			}
		}
	}

	/// <summary>
	/// Constructs the local port at _Ptr from _Val through ConstructLocalPort. A null target is
	/// skipped, and the two-argument delete runs only if construction throws.
	/// </summary>
	internal static unsafe void ConstructLocalPortValue(LocalPortAllocator* _Al, OmneoNeighborDiscoveryLocalPort* _Ptr, OmneoNeighborDiscoveryLocalPort* _Val)
	{
		OmneoNeighborDiscoveryLocalPort* ptr = _Ptr;
		bool flag = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructLocalPort(_Ptr, _Val);
			}
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				delete(ptr, _Ptr);
			}
		}
	}

	/// <summary>
	/// Writes the element address into the const iterator's first 32-bit word.
	/// GetConstIteratorPointer reads that word back.
	/// </summary>
	internal static unsafe RemotePortConstIterator* SetConstIteratorPointer(RemotePortConstIterator* _Iter, OmneoNeighborDiscoveryRemotePort* _Right)
	{
		*(int*)_Iter = (int)_Right;
		return _Iter;
	}

	/// <summary>
	/// Turns the iterator's first 32-bit word back into an element pointer. That word is the only
	/// state these helpers read from an iterator.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryRemotePort* GetConstIteratorPointer(RemotePortConstIterator* _Iter)
	{
		return (OmneoNeighborDiscoveryRemotePort*)(*(int*)_Iter);
	}

	/// <summary>
	/// Writes the element address into the mutable iterator's first 32-bit word. This is the
	/// counterpart of GetIteratorPointer.
	/// </summary>
	internal static unsafe RemotePortIterator* SetIteratorPointer(RemotePortIterator* _Iter, OmneoNeighborDiscoveryRemotePort* _Right)
	{
		*(int*)_Iter = (int)_Right;
		return _Iter;
	}

	internal static unsafe OmneoNeighborDiscoveryRemotePort* GetIteratorPointer(RemotePortIterator* _Iter)
	{
		return (OmneoNeighborDiscoveryRemotePort*)(*(int*)_Iter);
	}

	internal static unsafe _Nonscalar_ptr_iterator_tag GetConstIteratorCategory(RemotePortConstIterator* _Iter, OmneoNeighborDiscoveryRemotePort** _Ptr)
	{
		_Nonscalar_ptr_iterator_tag result = default(_Nonscalar_ptr_iterator_tag);
		return result;
	}

	internal static unsafe random_access_iterator_tag* GetRangeIteratorTag(random_access_iterator_tag* _Tag, RemotePortRangeIterator* _Iter)
	{
		return _Tag;
	}

	/// <summary>
	/// Constructs a remote port at _Ptr from _V0 through ConstructRemotePort. A null target is
	/// skipped, and the storage goes to the two-argument delete if construction throws.
	/// </summary>
	internal static unsafe void ConstructRemotePortFromRef(RemotePortAllocator* _Al, OmneoNeighborDiscoveryRemotePort* _Ptr, OmneoNeighborDiscoveryRemotePort* _V0)
	{
		OmneoNeighborDiscoveryRemotePort* ptr = _Ptr;
		bool flag = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructRemotePort(_Ptr, _V0);
			}
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				delete(ptr, _Ptr);
			}
		}
	}

	internal static unsafe int* GetRemotePortDistanceType(OmneoNeighborDiscoveryRemotePort* _Ptr)
	{
		return null;
	}

	/// <summary>
	/// Rotates [_First, _Last) left by the element count of [_First, _Mid), so the element at _Mid
	/// becomes the first element. The two pointer arguments after _Last are never read.
	/// </summary>
	internal static unsafe void RotateRemotePorts(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Mid, OmneoNeighborDiscoveryRemotePort* _Last, int* _DistanceType, OmneoNeighborDiscoveryRemotePort* _ValueType)
	{
		int shift = (int)(((byte*)_Mid - (byte*)_First) / 240);
		int count = (int)(((byte*)_Last - (byte*)_First) / 240);
		// The Euclidean loop below leaves the greatest common divisor of count and shift in
		// factor. That value is the number of independent cycles the rotation splits into. For
		// count 6 and shift 2, the remainders go 6,2 then 2,0, giving factor 2: two cycles of
		// three elements.
		int factor = count;
		int divisor = shift;
		while (divisor != 0)
		{
			int remainder = factor % divisor;
			factor = divisor;
			divisor = remainder;
		}
		// A shift of zero makes factor equal count. That case, and an empty range, return without
		// moving anything.
		if (factor >= count || factor <= 0)
		{
			return;
		}
		uint shiftBytes = (uint)(shift * 240);
		// Each outer pass starts a cycle at index factor and then factor-1, down to 1. Those
		// starting indices cover every residue modulo factor exactly once, so every cycle is
		// visited. factor is below count, so the first start always lies inside the range.
		OmneoNeighborDiscoveryRemotePort* hole = (OmneoNeighborDiscoveryRemotePort*)((byte*)_First + factor * 240);
		do
		{
			OmneoNeighborDiscoveryRemotePort* next = hole;
			// nextOne is the position shift elements ahead of hole. It wraps to _First when that
			// position would land exactly on _Last.
			OmneoNeighborDiscoveryRemotePort* nextOne = ((byte*)hole + shiftBytes != (byte*)_Last) ? (OmneoNeighborDiscoveryRemotePort*)((byte*)hole + shiftBytes) : _First;
			OmneoNeighborDiscoveryRemotePort* following;
			do
			{
				// Swapping along the cycle hole, hole+shift, hole+2·shift… pulls each later value
				// one step back. When the walk returns to hole, every position i holds the
				// original value from i+shift, modulo count.
				SwapRemotePorts(next, nextOne);
				next = nextOne;
				int remaining = (int)(((byte*)_Last - (byte*)nextOne) / 240);
				// The next position moves forward by shift when shift is smaller than the elements
				// left before _Last. Otherwise it wraps to _First plus the overflow. With count 5,
				// shift 2 and nextOne at index 4, remaining is 1, so the walk continues at index
				// 1.
				following = (shift < remaining) ? (OmneoNeighborDiscoveryRemotePort*)((byte*)nextOne + shiftBytes) : (OmneoNeighborDiscoveryRemotePort*)((byte*)_First + (shift - remaining) * 240);
				nextOne = following;
			}
			while (following != hole);
			factor--;
			hole = (OmneoNeighborDiscoveryRemotePort*)((byte*)hole - 240);
		}
		while (factor > 0);
	}

	/// <summary>
	/// Adds _Off elements (_Off·240 bytes) to the iterator's stored address. A negative _Off moves
	/// it backward.
	/// </summary>
	internal static unsafe void AdvanceRemoteIterator(RemotePortIterator* _Where, int _Off, random_access_iterator_tag _Tag)
	{
		int num = *(int*)_Where;
		num += _Off * 240;
		*(int*)_Where = num;
	}

	/// <summary>
	/// Constructs a remote port at _Ptr from a const source _V0 through ConstructRemotePort. A null
	/// target is skipped, and the two-argument delete runs if construction throws.
	/// </summary>
	internal static unsafe void ConstructRemotePortFromConstRef(RemotePortAllocator* _Al, OmneoNeighborDiscoveryRemotePort* _Ptr, OmneoNeighborDiscoveryRemotePort* _V0)
	{
		OmneoNeighborDiscoveryRemotePort* ptr = _Ptr;
		bool flag = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructRemotePort(_Ptr, _V0);
			}
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				delete(ptr, _Ptr);
			}
		}
	}

	internal static unsafe OmneoNeighborDiscoveryRemotePort** ForwardRemotePortPointer(OmneoNeighborDiscoveryRemotePort** _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Compares [_First1, _Last1) element by element with the range that starts at _First2 and
	/// returns false at the first mismatch. The byte gap between the two ranges is computed once
	/// and added to each step. The second range must hold at least as many elements as the first.
	/// An empty first range returns true.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool RemotePortRangesEqual(OmneoNeighborDiscoveryRemotePort* _First1, OmneoNeighborDiscoveryRemotePort* _Last1, OmneoNeighborDiscoveryRemotePort* _First2)
	{
		if (_First1 != _Last1)
		{
			int num = (int)((byte*)_First2 - (byte*)_First1);
			do
			{
				OmneoNeighborDiscoveryRemotePort* ptr = (OmneoNeighborDiscoveryRemotePort*)((byte*)_First1 + num);
				if (!RemotePortEquals(_First1, ptr))
				{
					return false;
				}
				_First1 = (OmneoNeighborDiscoveryRemotePort*)((byte*)_First1 + 240);
			}
			while (_First1 != _Last1);
		}
		return true;
	}

	/// <summary>
	/// Constructs a local port at _Ptr from _V0 through ConstructLocalPort. A null target is
	/// skipped, and the two-argument delete runs if construction throws.
	/// </summary>
	internal static unsafe void ConstructLocalPortFromRef(LocalPortAllocator* _Al, OmneoNeighborDiscoveryLocalPort* _Ptr, OmneoNeighborDiscoveryLocalPort* _V0)
	{
		OmneoNeighborDiscoveryLocalPort* ptr = _Ptr;
		bool flag = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructLocalPort(_Ptr, _V0);
			}
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				delete(ptr, _Ptr);
			}
		}
	}

	internal static unsafe OmneoNeighborDiscoveryLocalPort* GetLocalPortValueType(OmneoNeighborDiscoveryLocalPort* _Ptr)
	{
		return null;
	}

	/// <summary>
	/// Returns the signed element distance between the two stored addresses: a byte gap of 720
	/// gives 3, and a gap of -240 gives -1.
	/// </summary>
	internal static unsafe int IteratorDistance(RemotePortIterator* _Left, RemotePortConstIterator* _Right)
	{
		return (*(int*)_Left - *(int*)_Right) / 240;
	}

	internal static unsafe int ConstIteratorDistance(RemotePortConstIterator* _Left, RemotePortConstIterator* _Right)
	{
		return (*(int*)_Left - *(int*)_Right) / 240;
	}

	/// <summary>
	/// Rotates only when both parts are non-empty, which keeps shift between 1 and count-1 for
	/// RotateRemotePorts. It returns the new position of the element that started at _First, which
	/// is _First plus the length of [_Mid, _Last). For five elements with _Mid at index 2, that is
	/// _First+3. When no rotation is needed the same formula applies: _Mid == _Last gives _First,
	/// and _First == _Mid gives _Last.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryRemotePort* RotateRemotePortRange(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Mid, OmneoNeighborDiscoveryRemotePort* _Last)
	{
		if (_First != _Mid && _Mid != _Last)
		{
			RotateRemotePorts(_First, _Mid, _Last, null, null);
		}
		return (OmneoNeighborDiscoveryRemotePort*)((byte*)_First + ((byte*)_Last - (byte*)_Mid) / 240 * 240);
	}

	internal static unsafe void IterSwapRemotePorts(OmneoNeighborDiscoveryRemotePort* _Left, OmneoNeighborDiscoveryRemotePort* _Right)
	{
		SwapRemotePorts(_Left, _Right);
	}

	/// <summary>
	/// Same construct-in-place rule as the other local-port constructors, with an allocator wrapper
	/// argument that is never read.
	/// </summary>
	internal static unsafe void ConstructLocalPortWithWrapper(LocalPortAllocatorWrapper* _Al, OmneoNeighborDiscoveryLocalPort* _Ptr, OmneoNeighborDiscoveryLocalPort* _V0)
	{
		OmneoNeighborDiscoveryLocalPort* ptr = _Ptr;
		bool flag = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructLocalPort(_Ptr, _V0);
			}
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				delete(ptr, _Ptr);
			}
		}
	}

	/// <summary>
	/// Passes a default iterator tag to UninitializedCopyRemoteRangeCore along with the range,
	/// destination and allocator wrapper, and returns that call's result unchanged.
	/// </summary>
	internal static unsafe OmneoNeighborDiscoveryRemotePort* UninitializedCopyRemoteRange(RemotePortRangeIterator _First, RemotePortRangeIterator _Last, OmneoNeighborDiscoveryRemotePort* _Dest, RemotePortAllocatorWrapper* _Al)
	{
		_Nonscalar_ptr_iterator_tag _Ignored = default(_Nonscalar_ptr_iterator_tag);
		return UninitializedCopyRemoteRangeCore(_First, _Last, _Dest, _Al, _Ignored);
	}

	internal static unsafe random_access_iterator_tag* GetPointerIteratorTag(random_access_iterator_tag* _Tag, OmneoNeighborDiscoveryRemotePort** _Ptr)
	{
		return _Tag;
	}

	/// <summary>
	/// Counts elements between two pointers by dividing their byte difference by 240.
	/// </summary>
	internal static unsafe int RemotePortDistance(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last)
	{
		return (int)(((byte*)_Last - (byte*)_First) / 240);
	}

	/// <summary>
	/// Moves a raw element pointer held in memory by _Off elements. The pointer is updated through
	/// its low 32 bits, like the iterator helpers.
	/// </summary>
	internal static unsafe void AdvanceRemotePointer(OmneoNeighborDiscoveryRemotePort** _Where, int _Off)
	{
		int num = *(int*)_Where;
		num += _Off * 240;
		*(int*)_Where = num;
	}

	internal static unsafe OmneoNeighborDiscoveryLocalPort* MoveLocalPort(OmneoNeighborDiscoveryLocalPort* _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Constructs a local port at _Ptr from a const source _V0 through ConstructLocalPort. A null
	/// target is skipped, and the two-argument delete runs if construction throws.
	/// </summary>
	internal static unsafe void ConstructLocalPortFromConstRef(LocalPortAllocator* _Al, OmneoNeighborDiscoveryLocalPort* _Ptr, OmneoNeighborDiscoveryLocalPort* _V0)
	{
		OmneoNeighborDiscoveryLocalPort* ptr = _Ptr;
		bool flag = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructLocalPort(_Ptr, _V0);
			}
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				delete(ptr, _Ptr);
			}
		}
	}

	internal static unsafe _Nonscalar_ptr_iterator_tag GetRangeIteratorCategory(RemotePortRangeIterator* _Iter, OmneoNeighborDiscoveryRemotePort** _Ptr)
	{
		_Nonscalar_ptr_iterator_tag result = default(_Nonscalar_ptr_iterator_tag);
		return result;
	}

	/// <summary>
	/// Adds the element count of [_First, _Last) to *_Off in place. For a range of 480 bytes, *_Off
	/// grows by 2.
	/// </summary>
	internal static unsafe void AddRemotePortDistance(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, int* _Off, random_access_iterator_tag _Tag)
	{
		int num = (int)(*_Off + ((byte*)_Last - (byte*)_First) / 240);
		*_Off = num;
	}

	internal static unsafe void AdvanceRemotePointerTagged(OmneoNeighborDiscoveryRemotePort** _Where, int _Off, random_access_iterator_tag _Tag)
	{
		int num = *(int*)_Where;
		num += _Off * 240;
		*(int*)_Where = num;
	}

	internal static unsafe OmneoNeighborDiscoveryRemotePort* ForwardRemotePort(OmneoNeighborDiscoveryRemotePort* _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Constructs a local port at _Ptr from _V0 through ConstructLocalPort. A null target is
	/// skipped, and the two-argument delete runs if construction throws.
	/// </summary>
	internal static unsafe void ConstructLocalPortInPlace(LocalPortAllocator* _Al, OmneoNeighborDiscoveryLocalPort* _Ptr, OmneoNeighborDiscoveryLocalPort* _V0)
	{
		OmneoNeighborDiscoveryLocalPort* ptr = _Ptr;
		bool flag = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructLocalPort(_Ptr, _V0);
			}
			flag = true;
		}
		finally
		{
			if (!flag)
			{
				delete(ptr, _Ptr);
			}
		}
	}

	internal static unsafe OmneoNeighborDiscoveryRemotePort* GetRangeIteratorPointer(RemotePortRangeIterator* _Iter)
	{
		return (OmneoNeighborDiscoveryRemotePort*)(*(int*)_Iter);
	}

	/// <summary>
	/// Pre-increments the range iterator by one 240-byte element and returns the same iterator.
	/// </summary>
	internal static unsafe RemotePortRangeIterator* IncrementRangeIterator(RemotePortRangeIterator* ptr)
	{
		*(int*)ptr = *(int*)ptr + 240;
		return ptr;
	}

	internal static unsafe RemotePortIterator* IncrementRemoteIterator(RemotePortIterator* ptr)
	{
		*(int*)ptr = *(int*)ptr + 240;
		return ptr;
	}

	internal static unsafe OmneoNeighborDiscoveryAgentProxy* AssignAgentProxy(OmneoNeighborDiscoveryAgentProxy* t, OmneoNeighborDiscoveryAgentProxy* _Right)
	{
		return t;
	}

	/// <summary>
	/// Resolves the managed handler from the GCHandle slot at byte 92 of the native handler and
	/// forwards the label change with every argument unchanged. The sibling callbacks below use the
	/// same slot and forwarding pattern for owner, neighbor, local-port and overflow changes.
	/// </summary>
	internal static unsafe void HandleLabelChanged(OmneoNeighborDiscoveryAgentNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* label, OcaPropertyChangeType changeType)
	{
		GetEventHandler((GcHandleSlot*)((byte*)t + 92)).InternalOnLabelChanged(sessionID, context, emitterONo, label, changeType);
	}

	internal static unsafe void HandleOwnerChanged(OmneoNeighborDiscoveryAgentNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, uint owner, OcaPropertyChangeType changeType)
	{
		GetEventHandler((GcHandleSlot*)((byte*)t + 92)).InternalOnOwnerChanged(sessionID, context, emitterONo, owner, changeType);
	}

	internal static unsafe void HandleNeighborsChanged(OmneoNeighborDiscoveryAgentNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OmneoNeighborsChangedEventData* neighbors, OcaPropertyChangeType changeType)
	{
		GetEventHandler((GcHandleSlot*)((byte*)t + 92)).InternalOnNeighborsChanged(sessionID, context, emitterONo, neighbors, changeType);
	}

	internal static unsafe void HandleLocalPortsChanged(OmneoNeighborDiscoveryAgentNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, NativeLocalPortList* localPorts, OcaPropertyChangeType changeType)
	{
		GetEventHandler((GcHandleSlot*)((byte*)t + 92)).InternalOnLocalPortsChanged(sessionID, context, emitterONo, localPorts, changeType);
	}

	internal static unsafe void HandleIsOverflowChanged(OmneoNeighborDiscoveryAgentNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, [MarshalAs(UnmanagedType.U1)] bool isOverflow, OcaPropertyChangeType changeType)
	{
		GetEventHandler((GcHandleSlot*)((byte*)t + 92)).InternalOnIsOverflowChanged(sessionID, context, emitterONo, isOverflow, changeType);
	}

	/// <summary>
	/// Allocates a normal GCHandle to the managed handler, which keeps it reachable from native
	/// memory. The handle value goes into the slot's first 32-bit word. The handle stays alive
	/// until FreeGcHandleSlot releases it, so each Init call must be paired with one Free.
	/// </summary>
	internal static unsafe GcHandleSlot* InitGcHandleSlot(GcHandleSlot* slot, OmneoNeighborDiscoveryAgentEventHandler eventHandler)
	{
		IntPtr value = (IntPtr)GCHandle.Alloc(eventHandler);
		*(int*)slot = (int)value.ToPointer();
		return slot;
	}

	/// <summary>
	/// Frees the GCHandle stored in the slot and zeroes the slot. After this call, the event
	/// callbacks above must not be invoked through this slot.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe void FreeGcHandleSlot(GcHandleSlot* t)
	{
		IntPtr intPtr = new IntPtr(*(int*)t);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Free();
		*(int*)t = 0;
	}

	/// <summary>
	/// Points the existing GCHandle at a different handler without allocating a new handle. The
	/// slot must already hold a handle from InitGcHandleSlot.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe GcHandleSlot* SetGcHandleTarget(GcHandleSlot* target, OmneoNeighborDiscoveryAgentEventHandler eventHandler)
	{
		IntPtr intPtr = new IntPtr(*(int*)target);
		GCHandle gCHandle = (GCHandle)intPtr;
		gCHandle.Target = eventHandler;
		return target;
	}

	/// <summary>
	/// Rebuilds the GCHandle from the slot's stored value and casts its target to the event handler
	/// type. This is how every native callback reaches managed code.
	/// </summary>
	[SecuritySafeCritical]
	internal static unsafe OmneoNeighborDiscoveryAgentEventHandler GetEventHandler(GcHandleSlot* t)
	{
		IntPtr intPtr = new IntPtr(*(int*)t);
		GCHandle gCHandle = (GCHandle)intPtr;
		return (OmneoNeighborDiscoveryAgentEventHandler)gCHandle.Target;
	}

	internal static unsafe _Container_base0* GetIteratorContainer(_Iterator_base0* _Iter)
	{
		return null;
	}

	/// <summary>
	/// The security parameters hold two key blocks, one at byte 4 and one at byte 24. The two
	/// getters return pointers into the structure, so writes through them change the parameters in
	/// place.
	/// </summary>
	internal static unsafe NativeKeyBlock* GetSecurityParametersFirstKey(OmneoSecurityParameters* t)
	{
		return (NativeKeyBlock*)((byte*)t + 4);
	}

	internal static unsafe NativeKeyBlock* GetSecurityParametersSecondKey(OmneoSecurityParameters* t)
	{
		return (NativeKeyBlock*)((byte*)t + 24);
	}

	/// <summary>
	/// Zeroes the three 32-bit words of the storage header.
	/// </summary>
	internal static unsafe void InitVectorStorage(VectorStorage* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)((byte*)t + 8) = 0;
	}

	/// <summary>
	/// The flow getters below read fields at fixed byte offsets in the native flow record: 24, 40,
	/// 44, 48, 52, 56, 60, 76, 80 and 124. Moving any field in the native layout requires changing
	/// the matching offset here.
	/// </summary>
	internal static unsafe NativeNetworkAddressList* GetDanteFlowAddresses(OmneoNetworkDanteFlow* t)
	{
		return (NativeNetworkAddressList*)((byte*)t + 24);
	}

	internal static unsafe ushort GetDanteFlowFirstUInt16(OmneoNetworkDanteFlow* t)
	{
		return *(ushort*)((byte*)t + 48);
	}

	internal static unsafe float GetDanteFlowFirstFloat(OmneoNetworkDanteFlow* t)
	{
		return *(float*)((byte*)t + 40);
	}

	internal static unsafe OmneoEncoding GetDanteFlowEncoding(OmneoNetworkDanteFlow* t)
	{
		return (OmneoEncoding)(*(int*)((byte*)t + 44));
	}

	internal static unsafe float GetDanteFlowSecondFloat(OmneoNetworkDanteFlow* t)
	{
		return *(float*)((byte*)t + 52);
	}

	internal static unsafe ushort GetDanteFlowSecondUInt16(OmneoNetworkDanteFlow* t)
	{
		return *(ushort*)((byte*)t + 56);
	}

	internal static unsafe NativeUInt16List* GetDanteFlowMediaPortsPerSlot(OmneoNetworkDanteFlow* t)
	{
		return (NativeUInt16List*)((byte*)t + 60);
	}

	/// <summary>
	/// Treats any non-zero byte at offset 76 as true.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool GetDanteFlowFlag(OmneoNetworkDanteFlow* t)
	{
		return *((byte*)t + 76) != 0;
	}

	internal static unsafe OmneoSecurityParameters* GetDanteFlowSecurityParameters(OmneoNetworkDanteFlow* t)
	{
		return (OmneoSecurityParameters*)((byte*)t + 80);
	}

	internal static unsafe OcaNetworkMediaSourceOrSink GetDanteFlowSourceOrSink(OmneoNetworkDanteFlow* t)
	{
		return (OcaNetworkMediaSourceOrSink)(*(int*)((byte*)t + 124));
	}

	/// <summary>
	/// Copies the list storage, which sits 4 bytes into the list at flow offset 60. The address
	/// check skips self-assignment, so passing the flow's own list does nothing.
	/// </summary>
	internal static unsafe void SetDanteFlowMediaPortsPerSlot(OmneoNetworkDanteFlow* t, NativeUInt16List* nrMediaPortsPerSlot)
	{
		NativeUInt16List* ptr = (NativeUInt16List*)((byte*)t + 60);
		if (ptr != nrMediaPortsPerSlot)
		{
			AssignListStorage((ListStorage*)((byte*)ptr + 4), (ListStorage*)((byte*)nrMediaPortsPerSlot + 4));
		}
	}

	/// <summary>
	/// The local-flow layout differs from the full flow record: media ports at 24, the per-slot
	/// list at 52, the flag at 68 and the security parameters at 72.
	/// </summary>
	internal static unsafe NativeValue* GetLocalFlowMediaPorts(OmneoNetworkDanteLocalFlow* t)
	{
		return (NativeValue*)((byte*)t + 24);
	}

	internal static unsafe float GetLocalFlowFloat(OmneoNetworkDanteLocalFlow* t)
	{
		return *(float*)((byte*)t + 40);
	}

	internal static unsafe OmneoEncoding GetLocalFlowEncoding(OmneoNetworkDanteLocalFlow* t)
	{
		return (OmneoEncoding)(*(int*)((byte*)t + 44));
	}

	internal static unsafe ushort GetLocalFlowUInt16(OmneoNetworkDanteLocalFlow* t)
	{
		return *(ushort*)((byte*)t + 48);
	}

	internal static unsafe NativeUInt16List* GetLocalFlowMediaPortsPerSlot(OmneoNetworkDanteLocalFlow* t)
	{
		return (NativeUInt16List*)((byte*)t + 52);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool GetLocalFlowFlag(OmneoNetworkDanteLocalFlow* t)
	{
		return *((byte*)t + 68) != 0;
	}

	internal static unsafe OmneoSecurityParameters* GetLocalFlowSecurityParameters(OmneoNetworkDanteLocalFlow* t)
	{
		return (OmneoSecurityParameters*)((byte*)t + 72);
	}

	/// <summary>
	/// Copies the list storage at offset 4 of the per-slot list at byte 52. Self-assignment is
	/// skipped by the address check.
	/// </summary>
	internal static unsafe void SetLocalFlowMediaPortsPerSlot(OmneoNetworkDanteLocalFlow* t, NativeUInt16List* nrMediaPortsPerSlot)
	{
		NativeUInt16List* ptr = (NativeUInt16List*)((byte*)t + 52);
		if (ptr != nrMediaPortsPerSlot)
		{
			AssignListStorage((ListStorage*)((byte*)ptr + 4), (ListStorage*)((byte*)nrMediaPortsPerSlot + 4));
		}
	}

	/// <summary>
	/// Replaces the media-ports value at byte 24 through AssignNativeValue. Unlike the list
	/// setters, there is no self-assignment check here.
	/// </summary>
	internal static unsafe void SetLocalFlowMediaPorts(OmneoNetworkDanteLocalFlow* t, NativeValue* mediaPorts)
	{
		NativeValue* ptr = (NativeValue*)((byte*)t + 24);
		AssignNativeValue(ptr, mediaPorts);
	}

	/// <summary>
	/// Zeroes both words, then stores the head node returned by BuyFirstHeadNode in the first word.
	/// The head must exist before the container is used, and FreeFirstContainer or
	/// FreeFirstContainerAlloc deletes it through that same word. The second, third and fourth
	/// variants below follow the same pattern with their own head-node allocators.
	/// </summary>
	internal static unsafe void InitFirstContainerValue(FirstContainerValue* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)t = (int)BuyFirstHeadNode(t);
	}

	internal static unsafe void FreeFirstContainerAlloc(FirstContainerAlloc* t)
	{
		delete((void*)(*(int*)t));
	}

	internal static unsafe void InitFirstContainerAlloc(FirstContainerAlloc* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)t = (int)BuyFirstHeadNode((FirstContainerValue*)t);
	}

	internal static unsafe void FreeFirstContainer(FirstContainer* t)
	{
		delete((void*)(*(int*)t));
	}

	internal static unsafe void InitSecondContainerValue(SecondContainerValue* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)t = (int)BuySecondHeadNode(t);
	}

	internal static unsafe void FreeSecondContainerAlloc(SecondContainerAlloc* t)
	{
		delete((void*)(*(int*)t));
	}

	internal static unsafe void InitSecondContainerAlloc(SecondContainerAlloc* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)t = (int)BuySecondHeadNode((SecondContainerValue*)t);
	}

	internal static unsafe void FreeSecondContainer(SecondContainer* t)
	{
		delete((void*)(*(int*)t));
	}

	/// <summary>
	/// Destroys the map's contents first. It then deletes the map's own memory only when bit 0 of
	/// flags is set: flags 1 destroys and frees, and flags 0 only destroys. The pointer is returned
	/// in both cases.
	/// </summary>
	internal static unsafe void* DeleteDirectFlowMap(NativeDirectFlowMap* t, uint flags)
	{
		DestroyDirectFlowMap(t);
		if ((flags & 1u) != 0)
		{
			delete((void*)t);
		}
		return t;
	}

	internal static unsafe void InitThirdContainerValue(ThirdContainerValue* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)t = (int)BuyThirdHeadNode(t);
	}

	internal static unsafe void FreeThirdContainerAlloc(ThirdContainerAlloc* t)
	{
		delete((void*)(*(int*)t));
	}

	internal static unsafe void InitThirdContainerAlloc(ThirdContainerAlloc* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)t = (int)BuyThirdHeadNode((ThirdContainerValue*)t);
	}

	internal static unsafe void FreeThirdContainer(ThirdContainer* t)
	{
		delete((void*)(*(int*)t));
	}

	internal static unsafe void InitFourthContainerValue(FourthContainerValue* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)t = (int)BuyFourthHeadNode(t);
	}

	internal static unsafe void FreeFourthContainerAlloc(FourthContainerAlloc* t)
	{
		delete((void*)(*(int*)t));
	}

	internal static unsafe void InitFourthContainerAlloc(FourthContainerAlloc* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)t = (int)BuyFourthHeadNode((FourthContainerValue*)t);
	}

	internal static unsafe void FreeFourthContainer(FourthContainer* t)
	{
		delete((void*)(*(int*)t));
	}

	/// <summary>
	/// Runs DestroyLocalFlowMap and frees the map only when bit 0 of flags is set. The pointer is
	/// returned either way.
	/// </summary>
	internal static unsafe void* DeleteLocalFlowMap(NativeLocalFlowMap* t, uint flags)
	{
		DestroyLocalFlowMap(t);
		if ((flags & 1u) != 0)
		{
			delete((void*)t);
		}
		return t;
	}

	/// <summary>
	/// Reads a pointer stored at byte 216 of the record instead of returning the address of a
	/// field. The result is whatever pointer was last written there.
	/// </summary>
	internal static unsafe OcaMediaClock* GetDanteMediaClock(OmneoNetworkDante* t)
	{
		return (OcaMediaClock*)(*(int*)((byte*)t + 216));
	}

	internal static unsafe byte* GetKeyBytes(NativeKeyBlock* t)
	{
		return (byte*)t + 4;
	}

	/// <summary>
	/// Compares the 16 bytes that start 4 bytes into each key block and returns true only when all
	/// 16 match. A byte that is smaller or larger ends the loop with false. If the keys first
	/// differ at the third byte, two iterations pass and the third exits.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool KeysEqual(NativeKeyBlock* t, NativeKeyBlock* rhs)
	{
		NativeKeyBlock* ptr = (NativeKeyBlock*)((byte*)rhs + 4);
		NativeKeyBlock* ptr2 = ptr;
		NativeKeyBlock* ptr3 = (NativeKeyBlock*)((byte*)t + 4);
		uint remaining = 16u;
		byte b = *(byte*)ptr3;
		for (byte b2 = *(byte*)ptr2; b >= b2; b2 = *(byte*)ptr2)
		{
			if (b > b2)
			{
				break;
			}
			if (remaining == 1)
			{
				return true;
			}
			remaining--;
			ptr2 = (NativeKeyBlock*)((byte*)ptr2 + 1);
			// The second key is read at the same index as the first by adding the fixed gap
			// between the two byte arrays to the advancing rhs pointer.
			b = *((byte*)ptr2 + ((byte*)ptr3 - (byte*)ptr));
		}
		return false;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool KeysDiffer(NativeKeyBlock* t, NativeKeyBlock* rhs)
	{
		return !KeysEqual(t, rhs);
	}

	internal static unsafe SimpleVector* InitSimpleVector(SimpleVector* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)((byte*)t + 8) = 0;
		return t;
	}

	internal static unsafe SimpleVector* InitSimpleVector(SimpleVector* t, SimpleVectorAllocator* _Al)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)((byte*)t + 8) = 0;
		return t;
	}

	/// <summary>
	/// Zeroes the three header words and then has ConstructSimpleVectorItems create _Count items.
	/// The zeroed header is what that call starts from, so the order of these steps matters.
	/// </summary>
	internal static unsafe SimpleVector* InitSimpleVector(SimpleVector* t, uint _Count)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)((byte*)t + 8) = 0;
		ConstructSimpleVectorItems(t, _Count);
		return t;
	}
}
