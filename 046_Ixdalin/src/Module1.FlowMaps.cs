/*
 * Manages native flow-map entries, 52-byte network-address arrays and the handle that routes
 * native Dante events to a managed handler, all through raw pointers whose stored addresses are
 * 32-bit ints. Iterator helpers read, compare and step those 32-bit addresses, moving 52 bytes per
 * address element and offsetting 16 bytes into a map node for its value. Entry helpers build or
 * copy records that hold a 2-byte field at offset 0 and, at offset 4, either a 4-byte int or a
 * flow structure handed to gts or gtu. The event half stores a GCHandle in the native handler's
 * 32-bit slot at offset 92; AllocHandle must fill that slot before any Forward method or
 * SetHandleTarget runs, and FreeHandle ends its use.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using Ixdalin.Omneo.Diagnostics;
using Ixdalin.Omneo.Events;
using std;

internal partial class Module1
{
	/// <summary>
	/// Writes the first 32-bit word of t into the caller-supplied result and returns result, so the
	/// caller owns the storage and can use the return value directly in a comparison.
	/// </summary>
	internal unsafe static pe* FlowMapEnd(ow* t, pe* result)
	{
		*(int*)result = *(int*)t;
		return result;
	}

	/// <summary>
	/// The iterator's single word is a node address; the value lives 16 bytes into that node, so a
	/// word of 0x1000 yields 0x1010.
	/// </summary>
	internal unsafe static rc* FlowMapIteratorValue(pe* t)
	{
		return (rc*)(*(int*)t + 16);
	}

	/// <summary>
	/// Iterators are equal exactly when their stored 32-bit addresses match; nothing else is
	/// compared.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool FlowMapIteratorNotEqual(pe* t, pe* _Right)
	{
		return *(int*)t != *(int*)_Right;
	}

	/// <summary>
	/// Mirrors FlowMapEnd for the local-flow map: the first word of t is copied into result.
	/// </summary>
	internal unsafe static pf* LocalFlowMapEnd(pa* t, pf* result)
	{
		*(int*)result = *(int*)t;
		return result;
	}

	/// <summary>
	/// Same 16-byte node offset as FlowMapIteratorValue, yielding the local-flow value pointer.
	/// </summary>
	internal unsafe static rx* LocalFlowMapIteratorValue(pf* t)
	{
		return (rx*)(*(int*)t + 16);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool LocalFlowMapIteratorNotEqual(pf* t, pf* _Right)
	{
		return *(int*)t != *(int*)_Right;
	}

	/// <summary>
	/// Resets an entry in place: the 2-byte field at offset 0 and the int at offset 4 both become
	/// 0; bytes 2–3 are not written.
	/// </summary>
	internal unsafe static qs* InitEntry(qs* t)
	{
		*(short*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		return t;
	}

	/// <summary>
	/// Zeroes the 2-byte field, then calls the one-argument gts on the flow structure that starts
	/// at offset 4.
	/// </summary>
	internal unsafe static rc* InitEntry(rc* t)
	{
		*(short*)t = 0;
		Module1.gts((OmneoNetworkDanteFlow*)((byte*)t + 4));
		return t;
	}

	internal unsafe static rn* InitEntry(rn* t)
	{
		*(short*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		return t;
	}

	/// <summary>
	/// Like the rc overload, but the offset-4 structure is a local flow handed to gtu.
	/// </summary>
	internal unsafe static rx* InitEntry(rx* t)
	{
		*(short*)t = 0;
		Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)t + 4));
		return t;
	}

	/// <summary>
	/// Plain 32-bit address comparison, the inverse of FlowMapIteratorNotEqual.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool FlowMapIteratorEqual(pe* t, pe* _Right)
	{
		return *(int*)t == *(int*)_Right;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool LocalFlowMapIteratorEqual(pf* t, pf* _Right)
	{
		return *(int*)t == *(int*)_Right;
	}

	/// <summary>
	/// Subtracts the two stored addresses and divides by the 52-byte element size, e.g. 0x2068 −
	/// 0x2000 = 104 bytes gives 2; the result is negative when _Right is later, and integer
	/// division truncates toward zero.
	/// </summary>
	internal unsafe static int AddressIteratorDistance(ok* t, ok* _Right)
	{
		return (*(int*)t - *(int*)_Right) / 52;
	}

	/// <summary>
	/// Calls eqt only when both [_First, _Mid) and [_Mid, _Last) are non-empty, then returns _First
	/// moved forward by the element count of [_Mid, _Last).
	/// </summary>
	internal unsafe static OmneoNetworkAddress* RotateAddresses(OmneoNetworkAddress* _First, OmneoNetworkAddress* _Mid, OmneoNetworkAddress* _Last)
	{
		// With either sub-range empty there is nothing to reorder, so eqt is skipped but the
		// return value is still computed.
		bool flag = _First != _Mid && _Mid != _Last;
		if (flag)
		{
			Module1.eqt(_First, _Mid, _Last, 0, 0);
		}
		// Example: _First=1000, _Mid=1104, _Last=1260 gives (1260−1104)/52 = 3 elements, so
		// 1000+156 = 1156; if _First==_Mid this returns _Last, and if _Mid==_Last it returns
		// _First.
		return (OmneoNetworkAddress*)((byte*)_First + ((byte*)_Last - (byte*)_Mid) / 52 * 52);
	}

	/// <summary>
	/// Forwards both address pointers to eva unchanged.
	/// </summary>
	internal unsafe static void SwapAddresses(OmneoNetworkAddress* _Left, OmneoNetworkAddress* _Right)
	{
		Module1.eva(_Left, _Right);
	}

	/// <summary>
	/// Copies the 2-byte field and the offset-4 int from _V0 into the storage at _Ptr; a null _Ptr
	/// skips the copy but the call still completes normally.
	/// </summary>
	internal unsafe static void AllocConstruct(tc* _Al, qs* _Ptr, us* _V0)
	{
		qs* ptr = _Ptr;
		bool flag = false;
		try
		{
			// A null target is allowed and simply leaves nothing to write.
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				*(int*)((byte*)(void*)_Ptr + 4) = *(int*)((byte*)(void*)_V0 + 4);
			}
			// Set only after the copy finishes, so the finally block can tell a normal exit from
			// one caused by an exception.
			flag = true;
		}
		finally
		{
			// Runs only when an exception escaped the try block; the storage is passed to
			// Module1.delete with itself as both arguments, and the exception keeps propagating.
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Same two-field copy and exception handling as the overload above, taking the source as the
	/// same record type.
	/// </summary>
	internal unsafe static void AllocConstruct(tc* _Al, qs* _Ptr, qs* _V0)
	{
		qs* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				*(int*)((byte*)(void*)_Ptr + 4) = *(int*)((byte*)(void*)_V0 + 4);
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// The 2-byte field is copied directly; the offset-4 flow structure is copied by the
	/// two-argument gts, which is where an exception can arise and trigger the finally block.
	/// </summary>
	internal unsafe static void AllocConstruct(te* _Al, rc* _Ptr, sj* _V0)
	{
		rc* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gts((OmneoNetworkDanteFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void AllocConstruct(te* _Al, rc* _Ptr, rc* _V0)
	{
		rc* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gts((OmneoNetworkDanteFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Same scalar two-field copy as the qs overloads, applied to rn storage.
	/// </summary>
	internal unsafe static void AllocConstruct(tg* _Al, rn* _Ptr, ut* _V0)
	{
		rn* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				*(int*)((byte*)(void*)_Ptr + 4) = *(int*)((byte*)(void*)_V0 + 4);
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void AllocConstruct(tg* _Al, rn* _Ptr, rn* _V0)
	{
		rn* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				*(int*)((byte*)(void*)_Ptr + 4) = *(int*)((byte*)(void*)_V0 + 4);
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Local-flow variant: the 2-byte field is copied, then gtu copies the offset-4 structure from
	/// _V0.
	/// </summary>
	internal unsafe static void AllocConstruct(ti* _Al, rx* _Ptr, sk* _V0)
	{
		rx* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteLocalFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void AllocConstruct(ti* _Al, rx* _Ptr, rx* _V0)
	{
		rx* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteLocalFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void Destroy(su* t, ushort* _Ptr)
	{
	}

	internal unsafe static void Destroy(jq* t, uint* _Ptr)
	{
	}

	/// <summary>
	/// Passes a default _Nonscalar_ptr_iterator_tag so the call resolves to the evw overload that
	/// takes that tag, forwarding range, destination and allocator unchanged.
	/// </summary>
	internal unsafe static OmneoNetworkAddress* UninitializedCopyAddresses(ol _First, ol _Last, OmneoNetworkAddress* _Dest, qm* _Al)
	{
		_Nonscalar_ptr_iterator_tag iteratorTag = default(_Nonscalar_ptr_iterator_tag);
		return Module1.evw(_First, _Last, _Dest, _Al, iteratorTag);
	}

	/// <summary>
	/// Returns the tag pointer it was given; the address-pointer argument only steers overload
	/// choice.
	/// </summary>
	internal unsafe static random_access_iterator_tag* IteratorCategory(random_access_iterator_tag* t, OmneoNetworkAddress** unused)
	{
		return t;
	}

	/// <summary>
	/// Byte distance over 52, e.g. 260 bytes apart gives 5 addresses; reversed arguments give a
	/// negative count.
	/// </summary>
	internal unsafe static int AddressDistance(OmneoNetworkAddress* _First, OmneoNetworkAddress* _Last)
	{
		return (int)(((byte*)_Last - (byte*)_First) / 52);
	}

	/// <summary>
	/// Moves the stored 32-bit address by _Off whole elements, so _Off = −2 steps back 104 bytes.
	/// </summary>
	internal unsafe static void AdvanceAddress(OmneoNetworkAddress** _Where, int _Off)
	{
		*(int*)_Where = *(int*)_Where + _Off * 52;
	}

	/// <summary>
	/// Identical in effect to the matching AllocConstruct: copy both scalar fields unless _Ptr is
	/// null, and on an exception hand the storage to Module1.delete.
	/// </summary>
	internal unsafe static void AllocConstructValue(tc* t, qs* _Ptr, us* _V0)
	{
		qs* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				*(int*)((byte*)(void*)_Ptr + 4) = *(int*)((byte*)(void*)_V0 + 4);
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Copies the 2-byte field and the offset-4 int from _Right into t and returns t.
	/// </summary>
	internal unsafe static qs* ConstructEntry(qs* t, qs* _Right, void** unused)
	{
		*(short*)t = *(short*)_Right;
		*(int*)((byte*)t + 4) = *(int*)((byte*)(void*)_Right + 4);
		return t;
	}

	internal unsafe static void AllocConstructValue(te* t, rc* _Ptr, sj* _V0)
	{
		rc* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gts((OmneoNetworkDanteFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void AllocConstruct(rk* t, rc* _Ptr, rc* _V0)
	{
		rc* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gts((OmneoNetworkDanteFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void AllocConstructValue(rk* t, rc* _Ptr, rc* _V0)
	{
		rc* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gts((OmneoNetworkDanteFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Copies the 2-byte field, then uses the two-argument gts to copy the flow structure at offset
	/// 4; t is returned for chaining.
	/// </summary>
	internal unsafe static rc* ConstructEntry(rc* t, rc* _Right, void** unused)
	{
		*(short*)t = *(short*)_Right;
		Module1.gts((OmneoNetworkDanteFlow*)((byte*)t + 4), (OmneoNetworkDanteFlow*)((byte*)_Right + 4));
		return t;
	}

	internal unsafe static void AllocConstructValue(tg* t, rn* _Ptr, ut* _V0)
	{
		rn* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				*(int*)((byte*)(void*)_Ptr + 4) = *(int*)((byte*)(void*)_V0 + 4);
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static rn* ConstructEntry(rn* t, rn* _Right, void** unused)
	{
		*(short*)t = *(short*)_Right;
		*(int*)((byte*)t + 4) = *(int*)((byte*)(void*)_Right + 4);
		return t;
	}

	internal unsafe static void AllocConstructValue(ti* t, rx* _Ptr, sk* _V0)
	{
		rx* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteLocalFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void AllocConstruct(sf* t, rx* _Ptr, rx* _V0)
	{
		rx* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteLocalFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void AllocConstructValue(sf* t, rx* _Ptr, rx* _V0)
	{
		rx* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteLocalFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Local-flow counterpart of the rc ConstructEntry, copying offset 4 through gtu.
	/// </summary>
	internal unsafe static rx* ConstructEntry(rx* t, rx* _Right, void** unused)
	{
		*(short*)t = *(short*)_Right;
		Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)t + 4), (OmneoNetworkDanteLocalFlow*)((byte*)_Right + 4));
		return t;
	}

	internal unsafe static void Destroy(ss* _Al, ushort* _Ptr)
	{
	}

	internal unsafe static void Destroy(jt* _Al, uint* _Ptr)
	{
	}

	/// <summary>
	/// Returns a fresh default tag whatever the arguments; callers use the value only for overload
	/// selection.
	/// </summary>
	internal unsafe static _Nonscalar_ptr_iterator_tag GetIteratorCategory(ol* unused1, OmneoNetworkAddress** unused2)
	{
		_Nonscalar_ptr_iterator_tag iteratorTag = default(_Nonscalar_ptr_iterator_tag);
		return iteratorTag;
	}

	/// <summary>
	/// Adds to *_Off rather than overwriting it: starting at 3 with _Last 156 bytes past _First
	/// leaves 6.
	/// </summary>
	internal unsafe static void AddDistance(OmneoNetworkAddress* _First, OmneoNetworkAddress* _Last, int* _Off, random_access_iterator_tag unused)
	{
		*_Off = (int)(*_Off + ((byte*)_Last - (byte*)_First) / 52);
	}

	internal unsafe static void AdvanceAddress(OmneoNetworkAddress** _Where, int _Off, random_access_iterator_tag unused)
	{
		*(int*)_Where = *(int*)_Where + _Off * 52;
	}

	/// <summary>
	/// Returns _Arg as-is.
	/// </summary>
	internal unsafe static OmneoNetworkAddress* PassThrough(OmneoNetworkAddress* _Arg)
	{
		return _Arg;
	}

	internal unsafe static qs* ConstructEntry(qs* t, us* _Right, void** unused)
	{
		*(short*)t = *(short*)_Right;
		*(int*)((byte*)t + 4) = *(int*)((byte*)(void*)_Right + 4);
		return t;
	}

	internal unsafe static ushort* PassThrough(ushort* _Arg)
	{
		return _Arg;
	}

	internal unsafe static rc* ConstructEntry(rc* t, sj* _Right, void** unused)
	{
		*(short*)t = *(short*)_Right;
		Module1.gts((OmneoNetworkDanteFlow*)((byte*)t + 4), (OmneoNetworkDanteFlow*)((byte*)_Right + 4));
		return t;
	}

	internal unsafe static void AllocConstructValue(te* _Al, rc* _Ptr, rc* _V0)
	{
		rc* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gts((OmneoNetworkDanteFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Same flow copy as AllocConstructValue for rc, with the same null skip and exception path.
	/// </summary>
	internal unsafe static void AllocConstructForward(te* _Al, rc* _Ptr, rc* _V0)
	{
		rc* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gts((OmneoNetworkDanteFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static rn* ConstructEntry(rn* t, ut* _Right, void** unused)
	{
		*(short*)t = *(short*)_Right;
		*(int*)((byte*)t + 4) = *(int*)((byte*)(void*)_Right + 4);
		return t;
	}

	internal unsafe static rx* ConstructEntry(rx* t, sk* _Right, void** unused)
	{
		*(short*)t = *(short*)(void*)_Right;
		Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)t + 4), (OmneoNetworkDanteLocalFlow*)((byte*)_Right + 4));
		return t;
	}

	internal unsafe static void AllocConstructValue(ti* _Al, rx* _Ptr, rx* _V0)
	{
		rx* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteLocalFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void AllocConstructForward(ti* _Al, rx* _Ptr, rx* _V0)
	{
		rx* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteLocalFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void DestroyElement(ss* t, ushort* _Ptr)
	{
	}

	internal unsafe static void DestroyElement(jt* t, uint* _Ptr)
	{
	}

	/// <summary>
	/// The iterator's stored int is the address of the current element and is returned as that
	/// pointer.
	/// </summary>
	internal unsafe static OmneoNetworkAddress* AddressIteratorValue(ol* t)
	{
		return (OmneoNetworkAddress*)(*(int*)t);
	}

	/// <summary>
	/// Steps one 52-byte element forward in place and returns the same iterator so calls can be
	/// chained.
	/// </summary>
	internal unsafe static ol* AddressIteratorIncrement(ol* t)
	{
		*(int*)t = *(int*)t + 52;
		return t;
	}

	internal unsafe static om* AddressIteratorIncrement(om* t)
	{
		*(int*)t = *(int*)t + 52;
		return t;
	}

	/// <summary>
	/// Lets an om iterator be measured against an ok one; both are read as 32-bit addresses and
	/// divided by 52.
	/// </summary>
	internal unsafe static int AddressIteratorDistance(om* t, ok* _Right)
	{
		return (*(int*)t - *(int*)_Right) / 52;
	}

	/// <summary>
	/// Performs the same copy as AllocConstructCopy; _V0 is not changed afterwards.
	/// </summary>
	internal unsafe static void AllocConstructMove(te* t, rc* _Ptr, rc* _V0)
	{
		rc* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gts((OmneoNetworkDanteFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void AllocConstructCopy(te* t, rc* _Ptr, rc* _V0)
	{
		rc* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gts((OmneoNetworkDanteFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void AllocConstructMove(ti* t, rx* _Ptr, rx* _V0)
	{
		rx* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteLocalFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal unsafe static void AllocConstructCopy(ti* t, rx* _Ptr, rx* _V0)
	{
		rx* ptr = _Ptr;
		bool flag = false;
		try
		{
			bool flag2 = _Ptr == null;
			if (!flag2)
			{
				*(short*)(void*)_Ptr = *(short*)(void*)_V0;
				Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)_Ptr + 4), (OmneoNetworkDanteLocalFlow*)((byte*)_V0 + 4));
			}
			flag = true;
		}
		finally
		{
			bool flag3 = !flag;
			if (flag3)
			{
				Module1.delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Assignment form: overwrites an existing entry's 2-byte field and copies its flow through gts
	/// rather than constructing new storage, then returns t.
	/// </summary>
	[SpecialName]
	internal unsafe static rc* CopyEntry(rc* t, rc* source)
	{
		*(short*)t = *(short*)source;
		Module1.gts((OmneoNetworkDanteFlow*)((byte*)t + 4), (OmneoNetworkDanteFlow*)((byte*)source + 4));
		return t;
	}

	/// <summary>
	/// Same assignment for local-flow entries, copying offset 4 through gtu.
	/// </summary>
	[SpecialName]
	internal unsafe static rx* CopyEntry(rx* t, rx* source)
	{
		*(short*)t = *(short*)source;
		Module1.gtu((OmneoNetworkDanteLocalFlow*)((byte*)t + 4), (OmneoNetworkDanteLocalFlow*)((byte*)source + 4));
		return t;
	}

	internal unsafe static OmneoNetworkDanteProxy* CopyProxy(OmneoNetworkDanteProxy* t, OmneoNetworkDanteProxy* source)
	{
		return t;
	}

	/// <summary>
	/// Each Forward method follows this pattern: read the GCHandle from the 32-bit slot 92 bytes
	/// into the native handler, take its managed target and call the matching InternalOn method
	/// with the arguments passed through unchanged.
	/// </summary>
	internal unsafe static void ForwardLabelChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* label, OcaPropertyChangeType changeType)
	{
		// Offset 92 must already hold a live handle from AllocHandle; after FreeHandle sets it to
		// 0, converting it back to a GCHandle throws InvalidOperationException.
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnLabelChanged(sessionID, context, emitterONo, label, changeType);
	}

	internal unsafe static void ForwardOwnerChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, uint owner, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnOwnerChanged(sessionID, context, emitterONo, owner, changeType);
	}

	internal unsafe static void ForwardIDAdvertisedChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkNodeID* idAdvertised, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnIDAdvertisedChanged(sessionID, context, emitterONo, idAdvertised, changeType);
	}

	internal unsafe static void ForwardSystemInterfacesChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkProxyNetworkSystemInterfaceIDList* interfaces, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnSystemInterfacesChanged(sessionID, context, emitterONo, interfaces, changeType);
	}

	internal unsafe static void ForwardMediaPortsChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkProxyONoList* mediaPorts, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnMediaPortsChanged(sessionID, context, emitterONo, mediaPorts, changeType);
	}

	internal unsafe static void ForwardStatisticsChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkStatistics* statistics, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnStatisticsChanged(sessionID, context, emitterONo, statistics, changeType);
	}

	/// <summary>
	/// The native flow map pointer is handed straight to the managed side, so it is only valid for
	/// the duration of the call.
	/// </summary>
	internal unsafe static void ForwardFlowsChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkDanteProxyNetworkDanteFlowMap* flows, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnFlowsChanged(sessionID, context, emitterONo, flows, changeType);
	}

	internal unsafe static void ForwardMaxLatencyChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, float maxLatency, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnMaxLatencyChanged(sessionID, context, emitterONo, maxLatency, changeType);
	}

	internal unsafe static void ForwardLatencyChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, float latency, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnLatencyChanged(sessionID, context, emitterONo, latency, changeType);
	}

	internal unsafe static void ForwardEncodingChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaEncoding encoding, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnEncodingChanged(sessionID, context, emitterONo, encoding, changeType);
	}

	/// <summary>
	/// Direct-flow map pointer passed through as with ForwardFlowsChanged.
	/// </summary>
	internal unsafe static void ForwardDirectFlowsChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, NativeDirectFlowMap* flows, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnDirectFlowsChanged(sessionID, context, emitterONo, flows, changeType);
	}

	internal unsafe static void ForwardRxFramesPerPacketChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, ushort rxFramesPerPacket, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnRxFramesPerPacketChanged(sessionID, context, emitterONo, rxFramesPerPacket, changeType);
	}

	internal unsafe static void ForwardTxFramesPerPacketChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, ushort txFramesPerPacket, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnTxFramesPerPacketChanged(sessionID, context, emitterONo, txFramesPerPacket, changeType);
	}

	internal unsafe static void ForwardTxLatencyChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, float latency, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnTxLatencyChanged(sessionID, context, emitterONo, latency, changeType);
	}

	/// <summary>
	/// Has no changeType argument, unlike the property-change forwards.
	/// </summary>
	internal unsafe static void ForwardReceiveErrors(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, NativeValue* receiveErrors)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnReceiveErrors(sessionID, context, emitterONo, receiveErrors);
	}

	/// <summary>
	/// The deleted flow pointer is passed on as received; the managed handler gets it during this
	/// call.
	/// </summary>
	internal unsafe static void ForwardManualTxFlowDeleted(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OmneoNetworkDanteFlow* deletedFlow)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnManualTxFlowDeleted(sessionID, context, emitterONo, deletedFlow);
	}

	internal unsafe static void ForwardManualRxFlowAdded(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OmneoNetworkDanteFlow* addedFlow)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnManualRxFlowAdded(sessionID, context, emitterONo, addedFlow);
	}

	/// <summary>
	/// Local-flow map pointer forwarded as with ForwardFlowsChanged.
	/// </summary>
	internal unsafe static void ForwardLocalFlowsChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, NativeLocalFlowMap* flows, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnLocalFlowsChanged(sessionID, context, emitterONo, flows, changeType);
	}

	/// <summary>
	/// The mux value is passed by value, so the handler gets its own copy.
	/// </summary>
	internal unsafe static void ForwardAudioLineInputMuxChanged(OmneoNetworkDanteNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OmneoAudioLineInputMux mux, OcaPropertyChangeType changeType)
	{
		Module1.GetHandleTarget((vc*)((byte*)t + 92)).InternalOnAudioLineInputMuxChanged(sessionID, context, emitterONo, mux, changeType);
	}

	/// <summary>
	/// Creates a normal GCHandle, which keeps _Object alive and reachable until FreeHandle, and
	/// stores its integer form in the slot at _Par.
	/// </summary>
	internal unsafe static vc* AllocHandle(vc* _Par, OmneoNetworkDanteEventHandler _Object)
	{
		IntPtr handle = (IntPtr)GCHandle.Alloc(_Object);
		*(int*)(void*)_Par = handle.ToInt32();
		return _Par;
	}

	/// <summary>
	/// Rebuilds the handle from the slot, frees it and zeroes the slot, so a second call, or any
	/// Forward call afterward, converts 0 and throws InvalidOperationException.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void FreeHandle(vc* t)
	{
		IntPtr intPtr = new IntPtr(*(int*)t);
		GCHandle gchandle = (GCHandle)intPtr;
		gchandle.Free();
		*(int*)(void*)t = 0;
	}

	/// <summary>
	/// Retargets the existing handle to _Object without allocating a new one, so the slot's value
	/// stays the same; the slot must hold a live handle.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static vc* SetHandleTarget(vc* _Par, OmneoNetworkDanteEventHandler _Object)
	{
		IntPtr intPtr = new IntPtr(*(int*)_Par);
		GCHandle gchandle = (GCHandle)intPtr;
		gchandle.Target = _Object;
		return _Par;
	}

	/// <summary>
	/// Returns the handle's target cast to OmneoNetworkDanteEventHandler; a target of another type
	/// raises InvalidCastException.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static OmneoNetworkDanteEventHandler GetHandleTarget(vc* t)
	{
		IntPtr intPtr = new IntPtr(*(int*)t);
		GCHandle gchandle = (GCHandle)intPtr;
		return (OmneoNetworkDanteEventHandler)gchandle.Target;
	}

	/// <summary>
	/// Zeroes the first three 32-bit words at t.
	/// </summary>
	internal unsafe static void ClearVector(ek* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)((byte*)t + 8) = 0;
	}

	/// <summary>
	/// Zeroes the same three words as ClearVector and returns t.
	/// </summary>
	internal unsafe static dz* InitWithAllocator(dz* t, ej* _Al)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)((byte*)t + 8) = 0;
		return t;
	}

	internal unsafe static dz* InitSized(dz* t, uint _Count)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4) = 0;
		*(int*)((byte*)t + 8) = 0;
		// The three words are zeroed first so ezy starts from an all-zero state when it receives
		// _Count.
		Module1.ezy(t, _Count);
		return t;
	}
}
