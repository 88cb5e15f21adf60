/*
 * Implements, on raw 32-bit addresses, a growable array of 200-byte interface ID records, plus
 * allocators and iterators for arrays of message pointers, 8-byte session IDs, 24-byte entries and
 * 24-byte tree nodes. The array header holds three 32-bit addresses: storage start at offset 0,
 * one past the last element at offset 4, and the end of capacity at offset 8. Size, free space and
 * iteration all come from byte differences between these addresses, divided by the element size.
 * Each iterator type stores one address and moves it by the element size. The list wrapper and the
 * 16-byte array keep their data 4 bytes into the object, and the list forwards to the array
 * functions.
 */
using OCA_LIB_ASPNET_CS;
using Ocp1NetworkSystemInterface.NetworkSystemInterfaces;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

internal partial class Module1
{
	/// <summary>
	/// Counts free slots between the last element and the end of capacity. With 600 bytes between
	/// them the result is 600 / 200 = 3. The subtraction is done on 32-bit ints before widening.
	/// </summary>
	internal static unsafe uint UnusedCapacity(std.InterfaceIdVector* t)
	{
		return (uint)(((long)(*(int*)((byte*)t + 8L) - *(int*)((byte*)t + 4L))) / 200L);
	}

	/// <summary>
	/// Returns 1 when last and the capacity end differ and 0 when the array is full. The zeroed
	/// empty state counts as full, because both addresses are 0.
	/// </summary>
	internal static unsafe uint HasUnusedCapacity(std.InterfaceIdVector* t)
	{
		int result;
		if (*(int*)((byte*)t + 8L) == *(int*)((byte*)t + 4L))
		{
			result = 0;
		}
		else
		{
			result = 1;
		}
		return (uint)result;
	}

	/// <summary>
	/// Copies the storage start into the caller's iterator and returns that same buffer. An empty
	/// zeroed array therefore yields address 0.
	/// </summary>
	internal static unsafe std.InterfaceIdIterator* Begin(std.InterfaceIdVector* t, std.InterfaceIdIterator* _Result)
	{
		*(int*)_Result = *(int*)t;
		return _Result;
	}

	internal static unsafe std.InterfaceIdConstIterator* Begin(std.InterfaceIdVector* t, std.InterfaceIdConstIterator* _Result)
	{
		*(int*)_Result = *(int*)t;
		return _Result;
	}

	/// <summary>
	/// Copies the one-past-last address. Stepping 200 bytes at a time from Begin until the iterator
	/// equals End visits every element once.
	/// </summary>
	internal static unsafe std.InterfaceIdIterator* End(std.InterfaceIdVector* t, std.InterfaceIdIterator* _Result)
	{
		*(int*)_Result = *(int*)((byte*)t + 4L);
		return _Result;
	}

	internal static unsafe std.InterfaceIdConstIterator* End(std.InterfaceIdVector* t, std.InterfaceIdConstIterator* _Result)
	{
		*(int*)_Result = *(int*)((byte*)t + 4L);
		return _Result;
	}

	internal static unsafe std.InterfaceIdConstIterator* ConstBegin(std.InterfaceIdVector* t, std.InterfaceIdConstIterator* _Result)
	{
		*(int*)_Result = *(int*)t;
		return _Result;
	}

	internal static unsafe std.InterfaceIdConstIterator* ConstEnd(std.InterfaceIdVector* t, std.InterfaceIdConstIterator* _Result)
	{
		*(int*)_Result = *(int*)((byte*)t + 4L);
		return _Result;
	}

	/// <summary>
	/// Does nothing when the array is already full. Otherwise an empty array has its storage
	/// released through Tidy, and a non-empty one is reallocated to exactly its size: 1000 used
	/// bytes give a capacity of 5.
	/// </summary>
	internal static unsafe void ShrinkToFit(std.InterfaceIdVector* t)
	{
		uint last = (uint)(*(int*)((byte*)t + 4L));
		if (*(int*)((byte*)t + 8L) != (int)last)
		{
			uint first = (uint)(*(int*)t);
			if (first == last)
			{
				Tidy(t);
			}
			else
			{
				Reallocate(t, (uint)((int)(last - first) / 200));
			}
		}
	}

	/// <summary>
	/// Size is (last - first) / 200. UnusedCapacity measures from last instead, and GrowTo measures
	/// capacity from first.
	/// </summary>
	internal static unsafe uint Size(std.InterfaceIdVector* t)
	{
		return (uint)(((long)(*(int*)((byte*)t + 4L) - *(int*)t)) / 200L);
	}

	/// <summary>
	/// This limit keeps count * 200 within a 32-bit unsigned value: 21474836 * 200 = 4,294,967,200,
	/// and one more element would pass 4,294,967,295. Allocate and GrowTo use the same limit.
	/// </summary>
	internal static unsafe uint MaxSize(std.InterfaceIdVector* t)
	{
		return 21474836U;
	}

	/// <summary>
	/// Compares first with last only, so an array with reserved but unused storage still reports
	/// empty.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool Empty(std.InterfaceIdVector* t)
	{
		return *(int*)t == *(int*)((byte*)t + 4L);
	}

	/// <summary>
	/// Nothing is written into _Result; the caller's buffer comes back unchanged.
	/// </summary>
	internal static unsafe std.InterfaceIdAllocator* GetAllocator(std.InterfaceIdVector* t, std.InterfaceIdAllocator* _Result)
	{
		return _Result;
	}

	/// <summary>
	/// Returns first + _Pos * 200 without comparing _Pos to Size, so the caller must keep _Pos
	/// below Size. Position 2 on storage at 1000 gives 1400.
	/// </summary>
	internal static unsafe Ocp1NetworkSystemInterfaceID* At(std.InterfaceIdVector* t, uint _Pos)
	{
		return (Ocp1NetworkSystemInterfaceID*)(_Pos * 200U + (uint)(*(int*)t));
	}

	internal static unsafe Ocp1NetworkSystemInterfaceID* AtConst(std.InterfaceIdVector* t, uint _Pos)
	{
		return (Ocp1NetworkSystemInterfaceID*)(_Pos * 200U + (uint)(*(int*)t));
	}

	/// <summary>
	/// Front, Data and their const forms all return the storage start. On an empty zeroed array
	/// this is null, and Front points at no element.
	/// </summary>
	internal static unsafe Ocp1NetworkSystemInterfaceID* Front(std.InterfaceIdVector* t)
	{
		return (Ocp1NetworkSystemInterfaceID*)(*(int*)t);
	}

	internal static unsafe Ocp1NetworkSystemInterfaceID* FrontConst(std.InterfaceIdVector* t)
	{
		return (Ocp1NetworkSystemInterfaceID*)(*(int*)t);
	}

	internal static unsafe Ocp1NetworkSystemInterfaceID* Data(std.InterfaceIdVector* t)
	{
		return (Ocp1NetworkSystemInterfaceID*)(*(int*)t);
	}

	internal static unsafe Ocp1NetworkSystemInterfaceID* DataConst(std.InterfaceIdVector* t)
	{
		return (Ocp1NetworkSystemInterfaceID*)(*(int*)t);
	}

	/// <summary>
	/// Appends a copy of *_Val at the last address, then moves last on by 200 bytes. When _Val
	/// points into this array, the code keeps the element's index across the Reserve call rather
	/// than its address. It then rebuilds the source address from the start read after Reserve, so
	/// the copy comes from wherever the storage begins at that point.
	/// </summary>
	internal static unsafe void PushBack(std.InterfaceIdVector* t, Ocp1NetworkSystemInterfaceID* _Val)
	{
		uint last = (uint)(*(int*)((byte*)t + 4L));
		uint value = (uint)_Val;
		// This is the same test as Inside: _Val must lie in [first, last). For example, first
		// 1000, last 1600 and _Val 1400 give index 400 / 200 = 2.
		if (value < last && (uint)(*(int*)t) <= value)
		{
			int index = (int)(value - (uint)(*(int*)t)) / 200;
			// Storage is full when last equals the capacity end, and only then is Reserve asked
			// for one more slot.
			if ((int)last == *(int*)((byte*)t + 8L))
			{
				Reserve(t, 1U);
			}
			Ocp1NetworkSystemInterfaceID* source = (Ocp1NetworkSystemInterfaceID*)(index * 200 + *(int*)t);
			// The target is read again from offset 4 after Reserve, for the same reason the source
			// is rebuilt.
			Ocp1NetworkSystemInterfaceID* target = (Ocp1NetworkSystemInterfaceID*)(*(int*)((byte*)t + 4L));
			bool constructed = false;
			try
			{
				// A null target skips initialisation but still counts as constructed.
				if (target != null)
				{
					InitInterfaceId(target, source);
				}
				constructed = true;
			}
			finally
			{
				// constructed stays false only if InitInterfaceId throws. In that case the slot is
				// passed to delete, the exception leaves the method, and last is never advanced.
				if (!constructed)
				{
					delete((void*)target, (void*)target);
				}
			}
			*(int*)((byte*)t + 4L) = *(int*)((byte*)t + 4L) + 200;
		}
		else
		{
			// Here _Val lies outside the array, so it is copied directly once there is room.
			if ((int)last == *(int*)((byte*)t + 8L))
			{
				Reserve(t, 1U);
			}
			Ocp1NetworkSystemInterfaceID* target = (Ocp1NetworkSystemInterfaceID*)(*(int*)((byte*)t + 4L));
			bool constructed = false;
			try
			{
				if (target != null)
				{
					InitInterfaceId(target, _Val);
				}
				constructed = true;
			}
			finally
			{
				if (!constructed)
				{
					delete((void*)target, (void*)target);
				}
			}
			*(int*)((byte*)t + 4L) = *(int*)((byte*)t + 4L) + 200;
		}
	}

	internal static unsafe void Resize(std.InterfaceIdVector* t, uint _Count, Ocp1NetworkSystemInterfaceID* _Val)
	{
		ResizeCore(t, _Count, _Val);
	}

	/// <summary>
	/// Both Insert forms forward to InsertN, which writes the resulting iterator into _Result.
	/// Resize forwards to ResizeCore in the same way.
	/// </summary>
	internal static unsafe std.InterfaceIdIterator* Insert(std.InterfaceIdVector* t, std.InterfaceIdIterator* _Result, std.InterfaceIdConstIterator _Where, Ocp1NetworkSystemInterfaceID* _Val)
	{
		InsertN(t, _Result, _Where, 1U, _Val);
		return _Result;
	}

	internal static unsafe std.InterfaceIdIterator* Insert(std.InterfaceIdVector* t, std.InterfaceIdIterator* _Result, std.InterfaceIdConstIterator _Where, uint _Count, Ocp1NetworkSystemInterfaceID* _Val)
	{
		InsertN(t, _Result, _Where, _Count, _Val);
		return _Result;
	}

	/// <summary>
	/// Skips self-swap. Otherwise SwapAll exchanges the container bases, then the three addresses
	/// at offsets 0, 4 and 8 are exchanged pair by pair. Each array takes over the other's storage
	/// without any element being copied.
	/// </summary>
	internal static unsafe void Swap(std.InterfaceIdVector* t, std.InterfaceIdVector* _Right)
	{
		if (t != _Right)
		{
			SwapAll((std._Container_base0*)t, (std._Container_base0*)_Right);
			int first = *(int*)t;
			*(int*)t = *(int*)_Right;
			*(int*)_Right = first;
			int last = *(int*)((byte*)t + 4L);
			*(int*)((byte*)t + 4L) = *(int*)((byte*)_Right + 4L);
			*(int*)((byte*)_Right + 4L) = last;
			int end = *(int*)((byte*)t + 8L);
			*(int*)((byte*)t + 8L) = *(int*)((byte*)_Right + 8L);
			*(int*)((byte*)_Right + 8L) = end;
		}
	}

	/// <summary>
	/// Proposes a new capacity: the current capacity plus half of it, or _Count if that is larger.
	/// With capacity 4, half is 2 and the proposal is 6, so _Count 5 gives 6 and _Count 10 gives
	/// 10.
	/// </summary>
	internal static unsafe uint GrowTo(std.InterfaceIdVector* t, uint _Count)
	{
		uint capacity = (uint)((*(int*)((byte*)t + 8L) - *(int*)t) / 200);
		uint half = capacity >> 1;
		uint grown;
		// Written as limit - half < capacity so that the sum is never formed when it would pass
		// the limit. In that case growth drops to 0 and _Count is returned as asked.
		if (21474836U - half < capacity)
		{
			grown = 0U;
		}
		else
		{
			grown = half + capacity;
		}
		uint result;
		if (grown >= _Count)
		{
			result = grown;
		}
		else
		{
			result = _Count;
		}
		return result;
	}

	/// <summary>
	/// True when _Ptr lies within [first, last), compared as unsigned addresses. The capacity end
	/// is excluded, so a pointer into reserved but unused slots gives false.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool Inside(std.InterfaceIdVector* t, Ocp1NetworkSystemInterfaceID* _Ptr)
	{
		uint value = (uint)_Ptr;
		return value < (uint)(*(int*)((byte*)t + 4L)) && (uint)(*(int*)t) <= value;
	}

	internal static unsafe void OrphanRange(std.InterfaceIdVector* t, Ocp1NetworkSystemInterfaceID* _First, Ocp1NetworkSystemInterfaceID* _Last)
	{
	}

	internal static unsafe std.InterfaceIdAllocator* InitAllocator(std.InterfaceIdAllocator* t)
	{
		return t;
	}

	/// <summary>
	/// Zeroes first, last and the capacity end, giving the state that Empty reports as true and
	/// HasUnusedCapacity as 0. The allocator argument is not read.
	/// </summary>
	internal static unsafe std.InterfaceIdVectorValue* InitVectorValue(std.InterfaceIdVectorValue* t, std.InterfaceIdAllocator* A_0)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4L) = 0;
		*(int*)((byte*)t + 8L) = 0;
		return t;
	}

	internal static unsafe void ReleaseProxy(std.InterfaceIdVectorValue* t, std.InterfaceIdWrapAllocator* A_0)
	{
	}

	internal static unsafe void SwapAllocator(std.InterfaceIdVectorValue* t, std.InterfaceIdVectorValue* A_0)
	{
	}

	internal static unsafe std.InterfaceIdWrapAllocator* GetAllocator(std.InterfaceIdVectorValue* t, std.InterfaceIdWrapAllocator* _Result)
	{
		return _Result;
	}

	/// <summary>
	/// Applies the same zeroing of all three addresses to the other vector value type.
	/// </summary>
	internal static unsafe std.VectorValue* InitVectorValue(std.VectorValue* t)
	{
		*(int*)t = 0;
		*(int*)((byte*)t + 4L) = 0;
		*(int*)((byte*)t + 8L) = 0;
		return t;
	}

	/// <summary>
	/// The list's array starts 4 bytes in, so first is read at offset 8 - 4 and last at offset 8 of
	/// the list. The count is cut to 16 bits, so 65536 elements would read as 0.
	/// </summary>
	internal static unsafe ushort GetCount(InterfaceIdList* t)
	{
		return (ushort)((*(int*)((byte*)t + 8L) - *(int*)((byte*)t + 4L)) / 200);
	}

	/// <summary>
	/// Position is not compared with GetCount. Position 3 gives first + 600.
	/// </summary>
	internal static unsafe Ocp1NetworkSystemInterfaceID* GetItem(InterfaceIdList* t, ushort position)
	{
		return (Ocp1NetworkSystemInterfaceID*)(position * 200 + *(int*)((byte*)t + 4L));
	}

	internal static unsafe Ocp1NetworkSystemInterfaceID* GetItemConst(InterfaceIdList* t, ushort position)
	{
		return (Ocp1NetworkSystemInterfaceID*)(position * 200 + *(int*)((byte*)t + 4L));
	}

	/// <summary>
	/// Inserts at the position equal to the current count, so the element goes to the end.
	/// </summary>
	internal static unsafe void Add(InterfaceIdList* t, Ocp1NetworkSystemInterfaceID* element)
	{
		InsertAt(t, (ushort)((*(int*)((byte*)t + 8L) - *(int*)((byte*)t + 4L)) / 200), element);
	}

	/// <summary>
	/// Clear, Assign and IsEqual hand the array embedded at offset 4 to the array functions of the
	/// same name.
	/// </summary>
	internal static unsafe void Clear(InterfaceIdList* t)
	{
		Clear((std.InterfaceIdVector*)((byte*)t + 4L));
	}

	internal static unsafe InterfaceIdList* Assign(InterfaceIdList* t, InterfaceIdList* source)
	{
		// Assigning a list to itself returns it without touching the array.
		if (t != source)
		{
			Assign((std.InterfaceIdVector*)((byte*)t + 4L), (std.InterfaceIdVector*)((byte*)source + 4L));
		}
		return t;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsEqual(InterfaceIdList* t, InterfaceIdList* rhs)
	{
		return IsEqual((std.InterfaceIdVector*)((byte*)t + 4L), (std.InterfaceIdVector*)((byte*)rhs + 4L));
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsNotEqual(InterfaceIdList* t, InterfaceIdList* rhs)
	{
		// Negates the array comparison.
		return !IsEqual((std.InterfaceIdVector*)((byte*)t + 4L), (std.InterfaceIdVector*)((byte*)rhs + 4L));
	}

	internal static unsafe byte* GetBytes(ByteArray16* t)
	{
		// The 16 bytes start 4 bytes into the object, and this is the address returned.
		return (byte*)((byte*)t + 4L);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsEqual(ByteArray16* t, ByteArray16* rhs)
	{
		// Compares both arrays at that same 4-byte offset, byte by byte. It stops at the first
		// difference, so arrays that differ only in byte 15 read all 16 bytes before returning
		// false.
		byte* left = (byte*)t + 4L;
		byte* right = (byte*)rhs + 4L;
		for (uint index = 0U; index < 16U; index++)
		{
			if (left[index] != right[index])
			{
				return false;
			}
		}
		return true;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsNotEqual(ByteArray16* t, ByteArray16* rhs)
	{
		return !IsEqual(t, rhs);
	}

	[SpecialName]
	internal static unsafe std.MessagePointerAllocator* InitAllocator(std.MessagePointerAllocator* t, std.MessagePointerAllocator* A_0)
	{
		return t;
	}

	internal static unsafe std.MessagePointerWrapAllocator* SelectOnCopy(std.MessagePointerWrapAllocator* t, std.MessagePointerWrapAllocator* _Right)
	{
		return _Right;
	}

	internal static unsafe std.MessagePointerWrapAllocator* InitWrapAllocator(std.MessagePointerWrapAllocator* t)
	{
		return t;
	}

	/// <summary>
	/// A count of 0 returns null without calling new. Counts above 1073741823 are refused, since
	/// 1073741823 * 4 = 4,294,967,292 is the largest product that fits. ThrowBadAlloc is called on
	/// that refusal and when new returns null. The following return null is reached only if
	/// ThrowBadAlloc returns.
	/// </summary>
	internal static unsafe OcaMessageGeneral** Allocate(std.MessagePointerWrapAllocator* t, uint _Count)
	{
		void* ptr = null;
		if (_Count != 0U)
		{
			if (1073741823U < _Count)
			{
				ThrowBadAlloc();
				return null;
			}
			ptr = @new(_Count << 2);
			if (ptr == null)
			{
				ThrowBadAlloc();
				return null;
			}
		}
		return (OcaMessageGeneral**)ptr;
	}

	internal static unsafe void Deallocate(std.MessagePointerWrapAllocator* t, OcaMessageGeneral** _Ptr, uint _Count)
	{
		// _Count is not read; the whole block goes to delete.
		delete((void*)_Ptr);
	}

	/// <summary>
	/// Sets the pointer slot to 0; a null _Ptr is skipped.
	/// </summary>
	internal static unsafe void Construct(std.MessagePointerWrapAllocator* t, OcaMessageGeneral** _Ptr)
	{
		if (_Ptr != null)
		{
			*(int*)_Ptr = 0;
		}
	}

	internal static unsafe uint MaxSize(std.MessagePointerWrapAllocator* t)
	{
		return 1073741823U;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool Less(std.UShortLess* t, ushort* _Left, ushort* _Right)
	{
		// Both 16-bit keys widen to unsigned before comparing, so the order is plain numeric
		// order.
		return (uint)(*_Left) < (uint)(*_Right);
	}

	internal static unsafe std.TreeNodeWrapAllocator* SelectOnCopy(std.TreeNodeWrapAllocator* t, std.TreeNodeWrapAllocator* _Right)
	{
		return _Right;
	}

	internal static unsafe std.TreeNodeWrapAllocator* InitWrapAllocator(std.TreeNodeWrapAllocator* t)
	{
		return t;
	}

	/// <summary>
	/// Nodes take 24 bytes each, and 178956970 * 24 = 4,294,967,280 is the largest product that
	/// fits. Otherwise this follows the message-pointer Allocate.
	/// </summary>
	internal static unsafe std.TreeNode* Allocate(std.TreeNodeWrapAllocator* t, uint _Count)
	{
		void* ptr = null;
		if (_Count != 0U)
		{
			if (178956970U < _Count)
			{
				ThrowBadAlloc();
				return null;
			}
			ptr = @new(_Count * 24U);
			if (ptr == null)
			{
				ThrowBadAlloc();
				return null;
			}
		}
		return (std.TreeNode*)ptr;
	}

	internal static unsafe void Deallocate(std.TreeNodeWrapAllocator* t, std.TreeNode* _Ptr, uint _Count)
	{
		delete((void*)_Ptr);
	}

	internal static unsafe uint MaxSize(std.TreeNodeWrapAllocator* t)
	{
		return 178956970U;
	}

	[SpecialName]
	internal static unsafe std.SessionIdAllocator* InitAllocator(std.SessionIdAllocator* t, std.SessionIdAllocator* A_0)
	{
		return t;
	}

	internal static unsafe std.SessionIdWrapAllocator* SelectOnCopy(std.SessionIdWrapAllocator* t, std.SessionIdWrapAllocator* _Right)
	{
		return _Right;
	}

	internal static unsafe std.SessionIdWrapAllocator* InitWrapAllocator(std.SessionIdWrapAllocator* t)
	{
		return t;
	}

	/// <summary>
	/// Session IDs take 8 bytes each, hence the shift by 3. The limit gives 536870911 * 8 =
	/// 4,294,967,288.
	/// </summary>
	internal static unsafe OcaMessageSessionID* Allocate(std.SessionIdWrapAllocator* t, uint _Count)
	{
		void* ptr = null;
		if (_Count != 0U)
		{
			if (536870911U < _Count)
			{
				ThrowBadAlloc();
				return null;
			}
			ptr = @new(_Count << 3);
			if (ptr == null)
			{
				ThrowBadAlloc();
				return null;
			}
		}
		return (OcaMessageSessionID*)ptr;
	}

	internal static unsafe void Deallocate(std.SessionIdWrapAllocator* t, OcaMessageSessionID* _Ptr, uint _Count)
	{
		delete((void*)_Ptr);
	}

	internal static unsafe uint MaxSize(std.SessionIdWrapAllocator* t)
	{
		return 536870911U;
	}

	[SpecialName]
	internal static unsafe std.EntryAllocator* InitAllocator(std.EntryAllocator* t, std.EntryAllocator* A_0)
	{
		return t;
	}

	internal static unsafe std.EntryWrapAllocator* SelectOnCopy(std.EntryWrapAllocator* t, std.EntryWrapAllocator* _Right)
	{
		return _Right;
	}

	internal static unsafe std.EntryWrapAllocator* InitWrapAllocator(std.EntryWrapAllocator* t)
	{
		return t;
	}

	/// <summary>
	/// Entries take 24 bytes, with the same limit as tree nodes.
	/// </summary>
	internal static unsafe std.Entry* Allocate(std.EntryWrapAllocator* t, uint _Count)
	{
		void* ptr = null;
		if (_Count != 0U)
		{
			if (178956970U < _Count)
			{
				ThrowBadAlloc();
				return null;
			}
			ptr = @new(_Count * 24U);
			if (ptr == null)
			{
				ThrowBadAlloc();
				return null;
			}
		}
		return (std.Entry*)ptr;
	}

	internal static unsafe void Deallocate(std.EntryWrapAllocator* t, std.Entry* _Ptr, uint _Count)
	{
		delete((void*)_Ptr);
	}

	/// <summary>
	/// Runs InitEntry on the slot, and a null _Ptr skips it. If InitEntry throws, constructed stays
	/// false and the finally block passes the slot to delete before the exception continues.
	/// </summary>
	internal static unsafe void Construct(std.EntryWrapAllocator* t, std.Entry* _Ptr)
	{
		std.Entry* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr != null)
			{
				InitEntry(_Ptr);
			}
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal static unsafe uint MaxSize(std.EntryWrapAllocator* t)
	{
		return 178956970U;
	}

	[SpecialName]
	internal static unsafe std.InterfaceIdAllocator* InitAllocator(std.InterfaceIdAllocator* t, std.InterfaceIdAllocator* A_0)
	{
		return t;
	}

	internal static unsafe std.InterfaceIdWrapAllocator* SelectOnCopy(std.InterfaceIdWrapAllocator* t, std.InterfaceIdWrapAllocator* _Right)
	{
		return _Right;
	}

	internal static unsafe std.InterfaceIdWrapAllocator* InitWrapAllocator(std.InterfaceIdWrapAllocator* t)
	{
		return t;
	}

	/// <summary>
	/// Interface ID records take 200 bytes each and use the limit shared with MaxSize and GrowTo.
	/// </summary>
	internal static unsafe Ocp1NetworkSystemInterfaceID* Allocate(std.InterfaceIdWrapAllocator* t, uint _Count)
	{
		void* ptr = null;
		if (_Count != 0U)
		{
			if (21474836U < _Count)
			{
				ThrowBadAlloc();
				return null;
			}
			ptr = @new(_Count * 200U);
			if (ptr == null)
			{
				ThrowBadAlloc();
				return null;
			}
		}
		return (Ocp1NetworkSystemInterfaceID*)ptr;
	}

	internal static unsafe void Deallocate(std.InterfaceIdWrapAllocator* t, Ocp1NetworkSystemInterfaceID* _Ptr, uint _Count)
	{
		delete((void*)_Ptr);
	}

	/// <summary>
	/// Follows the same pattern as the entry Construct, with InitInterfaceId building the default
	/// value.
	/// </summary>
	internal static unsafe void Construct(std.InterfaceIdWrapAllocator* t, Ocp1NetworkSystemInterfaceID* _Ptr)
	{
		Ocp1NetworkSystemInterfaceID* ptr = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr != null)
			{
				InitInterfaceId(_Ptr);
			}
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)ptr, (void*)_Ptr);
			}
		}
	}

	internal static unsafe uint MaxSize(std.InterfaceIdWrapAllocator* t)
	{
		return 21474836U;
	}

	/// <summary>
	/// Stores only the element address; the container argument is not kept. Two iterators therefore
	/// compare equal exactly when their addresses match.
	/// </summary>
	internal static unsafe std.MessagePointerConstIterator* InitIterator(std.MessagePointerConstIterator* t, OcaMessageGeneral** _Parg, std._Container_base0* _Pvector)
	{
		*(int*)t = (int)_Parg;
		return t;
	}

	internal static unsafe OcaMessageGeneral** GetPointer(std.MessagePointerConstIterator* t)
	{
		return (OcaMessageGeneral**)(*(int*)t);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsEqual(std.MessagePointerConstIterator* t, std.MessagePointerConstIterator* _Right)
	{
		return *(int*)t == *(int*)_Right;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsNotEqual(std.MessagePointerConstIterator* t, std.MessagePointerConstIterator* _Right)
	{
		return *(int*)t != *(int*)_Right;
	}

	internal static unsafe std.MessagePointerIterator* InitIterator(std.MessagePointerIterator* t, OcaMessageGeneral** _Parg, std._Container_base0* _Pvector)
	{
		*(int*)t = (int)_Parg;
		return t;
	}

	internal static unsafe OcaMessageGeneral** GetPointer(std.MessagePointerIterator* t)
	{
		return (OcaMessageGeneral**)(*(int*)t);
	}

	/// <summary>
	/// Tree iterators hold the node address in the same single field.
	/// </summary>
	internal static unsafe std.TreeIterator* InitIterator(std.TreeIterator* t, std.TreeNode* _Pnode, std.Tree* _Plist)
	{
		*(int*)t = (int)_Pnode;
		return t;
	}

	/// <summary>
	/// The value sits 16 bytes into the 24-byte node, so a node at 5000 yields its value at 5016.
	/// MemberAccess uses the same offset.
	/// </summary>
	internal static unsafe std.TreeValue* Dereference(std.TreeIterator* t)
	{
		return (std.TreeValue*)(*(int*)t + 16);
	}

	internal static unsafe std.TreeConstIterator* InitIterator(std.TreeConstIterator* t, std.TreeNode* _Pnode, std.Tree* _Plist)
	{
		*(int*)t = (int)_Pnode;
		return t;
	}

	internal static unsafe std.TreeValue* Dereference(std.TreeConstIterator* t)
	{
		return (std.TreeValue*)(*(int*)t + 16);
	}

	/// <summary>
	/// Movement through the tree is left to the unchecked iterator's Increment, which acts on the
	/// same address field at offset 0. The const iterator itself is returned.
	/// </summary>
	internal static unsafe std.TreeConstIterator* Increment(std.TreeConstIterator* t)
	{
		Increment((std.TreeUncheckedIterator*)t);
		return t;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsEqual(std.TreeConstIterator* t, std.TreeConstIterator* _Right)
	{
		return *(int*)t == *(int*)_Right;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsNotEqual(std.TreeConstIterator* t, std.TreeConstIterator* _Right)
	{
		return *(int*)t != *(int*)_Right;
	}

	internal static unsafe std.TreeNode* GetNode(std.TreeUncheckedIterator* t)
	{
		return (std.TreeNode*)(*(int*)t);
	}

	/// <summary>
	/// The predicate is not stored; the comparer comes back as passed.
	/// </summary>
	internal static unsafe std.UShortMap.value_compare* InitValueCompare(std.UShortMap.value_compare* t, std.UShortLess _Pred)
	{
		return t;
	}

	internal static unsafe std.SessionIdConstIterator* InitIterator(std.SessionIdConstIterator* t, OcaMessageSessionID* _Parg, std._Container_base0* _Pvector)
	{
		*(int*)t = (int)_Parg;
		return t;
	}

	internal static unsafe OcaMessageSessionID* GetPointer(std.SessionIdConstIterator* t)
	{
		return (OcaMessageSessionID*)(*(int*)t);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsEqual(std.SessionIdConstIterator* t, std.SessionIdConstIterator* _Right)
	{
		return *(int*)t == *(int*)_Right;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsNotEqual(std.SessionIdConstIterator* t, std.SessionIdConstIterator* _Right)
	{
		return *(int*)t != *(int*)_Right;
	}

	internal static unsafe std.SessionIdIterator* InitIterator(std.SessionIdIterator* t, OcaMessageSessionID* _Parg, std._Container_base0* _Pvector)
	{
		*(int*)t = (int)_Parg;
		return t;
	}

	internal static unsafe OcaMessageSessionID* GetPointer(std.SessionIdIterator* t)
	{
		return (OcaMessageSessionID*)(*(int*)t);
	}

	internal static unsafe std.EntryConstIterator* InitIterator(std.EntryConstIterator* t, std.Entry* _Parg, std._Container_base0* _Pvector)
	{
		*(int*)t = (int)_Parg;
		return t;
	}

	internal static unsafe std.Entry* GetPointer(std.EntryConstIterator* t)
	{
		return (std.Entry*)(*(int*)t);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsEqual(std.EntryConstIterator* t, std.EntryConstIterator* _Right)
	{
		return *(int*)t == *(int*)_Right;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsNotEqual(std.EntryConstIterator* t, std.EntryConstIterator* _Right)
	{
		return *(int*)t != *(int*)_Right;
	}

	internal static unsafe std.EntryIterator* InitIterator(std.EntryIterator* t, std.Entry* _Parg, std._Container_base0* _Pvector)
	{
		*(int*)t = (int)_Parg;
		return t;
	}

	internal static unsafe std.Entry* GetPointer(std.EntryIterator* t)
	{
		return (std.Entry*)(*(int*)t);
	}

	internal static unsafe std.InterfaceIdConstIterator* InitIterator(std.InterfaceIdConstIterator* t, Ocp1NetworkSystemInterfaceID* _Parg, std._Container_base0* _Pvector)
	{
		*(int*)t = (int)_Parg;
		return t;
	}

	internal static unsafe Ocp1NetworkSystemInterfaceID* GetPointer(std.InterfaceIdConstIterator* t)
	{
		return (Ocp1NetworkSystemInterfaceID*)(*(int*)t);
	}

	/// <summary>
	/// Steps forward one 200-byte record, so address 1000 becomes 1200.
	/// </summary>
	internal static unsafe std.InterfaceIdConstIterator* Increment(std.InterfaceIdConstIterator* t)
	{
		*(int*)t = *(int*)t + 200;
		return t;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsEqual(std.InterfaceIdConstIterator* t, std.InterfaceIdConstIterator* _Right)
	{
		return *(int*)t == *(int*)_Right;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsNotEqual(std.InterfaceIdConstIterator* t, std.InterfaceIdConstIterator* _Right)
	{
		return *(int*)t != *(int*)_Right;
	}

	internal static unsafe std.InterfaceIdIterator* InitIterator(std.InterfaceIdIterator* t, Ocp1NetworkSystemInterfaceID* _Parg, std._Container_base0* _Pvector)
	{
		*(int*)t = (int)_Parg;
		return t;
	}

	internal static unsafe Ocp1NetworkSystemInterfaceID* GetPointer(std.InterfaceIdIterator* t)
	{
		return (Ocp1NetworkSystemInterfaceID*)(*(int*)t);
	}

	/// <summary>
	/// A copy takes the source's allocator, _Right.
	/// </summary>
	internal static unsafe std.GenericWrapAllocator* SelectOnCopy(std.GenericWrapAllocator* t, std.GenericWrapAllocator* _Right)
	{
		return _Right;
	}

	internal static unsafe void Deallocate(std.MessagePointerAllocator* t, OcaMessageGeneral** _Ptr, uint _Count)
	{
		delete((void*)_Ptr);
	}

	/// <summary>
	/// Applies the same limit, zero-count and failure handling as the wrapped message-pointer
	/// Allocate.
	/// </summary>
	internal static unsafe OcaMessageGeneral** Allocate(std.MessagePointerAllocator* t, uint _Count)
	{
		void* ptr = null;
		if (_Count != 0U)
		{
			if (1073741823U < _Count)
			{
				ThrowBadAlloc();
				return null;
			}
			ptr = @new(_Count << 2);
			if (ptr == null)
			{
				ThrowBadAlloc();
				return null;
			}
		}
		return (OcaMessageGeneral**)ptr;
	}

	internal static unsafe std.MessagePointerWrapAllocator* InitWrapAllocator(std.MessagePointerWrapAllocator* t, std.MessagePointerAllocator* _Right)
	{
		return t;
	}

	/// <summary>
	/// Returns the same limit as the matching Allocate check; the other TraitsMaxSize functions
	/// follow this rule for their types.
	/// </summary>
	internal static unsafe uint TraitsMaxSize(std.MessagePointerAllocator* _Al)
	{
		return 1073741823U;
	}

	/// <summary>
	/// Returns t unchanged, without reading _Al.
	/// </summary>
	internal static unsafe std.MessagePointerAllocator* RebindAllocator(std.MessagePointerAllocator* t, std.MessagePointerAllocator* _Al)
	{
		return t;
	}

	internal static unsafe std.TreeNodeWrapAllocator* InitWrapAllocator(std.TreeNodeWrapAllocator* t, std.TreeNodeAllocator* _Right)
	{
		return t;
	}

	internal static unsafe std.TreeNodeAllocator* InitAllocator(std.TreeNodeAllocator* t)
	{
		return t;
	}

	internal static unsafe void Deallocate(std.TreeNodeAllocator* t, std.TreeNode* _Ptr, uint _Count)
	{
		delete((void*)_Ptr);
	}

	internal static unsafe std.TreeNode* Allocate(std.TreeNodeAllocator* t, uint _Count)
	{
		void* ptr = null;
		if (_Count != 0U)
		{
			if (178956970U < _Count)
			{
				ThrowBadAlloc();
				return null;
			}
			ptr = @new(_Count * 24U);
			if (ptr == null)
			{
				ThrowBadAlloc();
				return null;
			}
		}
		return (std.TreeNode*)ptr;
	}

	internal static unsafe uint TraitsMaxSize(std.TreeNodeAllocator* _Al)
	{
		return 178956970U;
	}

	internal static unsafe std.TreeNodeAllocator* RebindAllocator(std.TreeNodeAllocator* t, std.TreeNodeAllocator* _Al)
	{
		return t;
	}

	internal static unsafe void Deallocate(std.SessionIdAllocator* t, OcaMessageSessionID* _Ptr, uint _Count)
	{
		delete((void*)_Ptr);
	}

	internal static unsafe OcaMessageSessionID* Allocate(std.SessionIdAllocator* t, uint _Count)
	{
		void* ptr = null;
		if (_Count != 0U)
		{
			if (536870911U < _Count)
			{
				ThrowBadAlloc();
				return null;
			}
			ptr = @new(_Count << 3);
			if (ptr == null)
			{
				ThrowBadAlloc();
				return null;
			}
		}
		return (OcaMessageSessionID*)ptr;
	}

	internal static unsafe std.SessionIdWrapAllocator* InitWrapAllocator(std.SessionIdWrapAllocator* t, std.SessionIdAllocator* _Right)
	{
		return t;
	}

	internal static unsafe uint TraitsMaxSize(std.SessionIdAllocator* _Al)
	{
		return 536870911U;
	}

	internal static unsafe std.SessionIdAllocator* RebindAllocator(std.SessionIdAllocator* t, std.SessionIdAllocator* _Al)
	{
		return t;
	}

	internal static unsafe void Deallocate(std.EntryAllocator* t, std.Entry* _Ptr, uint _Count)
	{
		delete((void*)_Ptr);
	}

	internal static unsafe std.Entry* Allocate(std.EntryAllocator* t, uint _Count)
	{
		void* ptr = null;
		if (_Count != 0U)
		{
			if (178956970U < _Count)
			{
				ThrowBadAlloc();
				return null;
			}
			ptr = @new(_Count * 24U);
			if (ptr == null)
			{
				ThrowBadAlloc();
				return null;
			}
		}
		return (std.Entry*)ptr;
	}

	internal static unsafe std.EntryWrapAllocator* InitWrapAllocator(std.EntryWrapAllocator* t, std.EntryAllocator* _Right)
	{
		return t;
	}

	internal static unsafe uint TraitsMaxSize(std.EntryAllocator* _Al)
	{
		return 178956970U;
	}

	internal static unsafe std.EntryAllocator* RebindAllocator(std.EntryAllocator* t, std.EntryAllocator* _Al)
	{
		return t;
	}

	internal static unsafe void Deallocate(std.InterfaceIdAllocator* t, Ocp1NetworkSystemInterfaceID* _Ptr, uint _Count)
	{
		delete((void*)_Ptr);
	}

	internal static unsafe Ocp1NetworkSystemInterfaceID* Allocate(std.InterfaceIdAllocator* t, uint _Count)
	{
		void* ptr = null;
		if (_Count != 0U)
		{
			if (21474836U < _Count)
			{
				ThrowBadAlloc();
				return null;
			}
			ptr = @new(_Count * 200U);
			if (ptr == null)
			{
				ThrowBadAlloc();
				return null;
			}
		}
		return (Ocp1NetworkSystemInterfaceID*)ptr;
	}

	internal static unsafe std.InterfaceIdWrapAllocator* InitWrapAllocator(std.InterfaceIdWrapAllocator* t, std.InterfaceIdAllocator* _Right)
	{
		return t;
	}

	internal static unsafe uint TraitsMaxSize(std.InterfaceIdAllocator* _Al)
	{
		return 21474836U;
	}

	internal static unsafe std.InterfaceIdAllocator* RebindAllocator(std.InterfaceIdAllocator* t, std.InterfaceIdAllocator* _Al)
	{
		return t;
	}

	/// <summary>
	/// Moves back _Off pointers of 4 bytes each by adding -4 * _Off. _Off 3 lowers the address by
	/// 12, and a negative _Off moves it forward.
	/// </summary>
	internal static unsafe std.MessagePointerConstIterator* SubtractAssign(std.MessagePointerConstIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + unchecked(-4 * _Off);
		return t;
	}

	internal static unsafe void CompatCheck(std.MessagePointerConstIterator* t, std.MessagePointerConstIterator* A_0)
	{
	}

	/// <summary>
	/// Shifting left by 2 multiplies by the 4-byte slot size, so _Off 3 adds 12.
	/// </summary>
	internal static unsafe std.MessagePointerIterator* AddAssign(std.MessagePointerIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + ((int)((uint)_Off) << 2);
		return t;
	}

	internal static unsafe std.MessagePointerIterator* SubtractAssign(std.MessagePointerIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + unchecked(-4 * _Off);
		return t;
	}

	internal static unsafe std.TreeValue* MemberAccess(std.TreeIterator* t)
	{
		// Uses the same 16-byte offset as Dereference.
		return (std.TreeValue*)(*(int*)t + 16);
	}

	internal static unsafe std.TreeValue* MemberAccess(std.TreeConstIterator* t)
	{
		return (std.TreeValue*)(*(int*)t + 16);
	}

	internal static unsafe std.TreeUncheckedIterator* InitIterator(std.TreeUncheckedIterator* t, std.TreeNode* _Pnode, std.Tree* _Plist)
	{
		*(int*)t = (int)_Pnode;
		return t;
	}

	/// <summary>
	/// Uses 8-byte steps, so _Off 2 moves back 16 bytes.
	/// </summary>
	internal static unsafe std.SessionIdConstIterator* SubtractAssign(std.SessionIdConstIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + unchecked(-8 * _Off);
		return t;
	}

	internal static unsafe void CompatCheck(std.SessionIdConstIterator* t, std.SessionIdConstIterator* A_0)
	{
	}

	/// <summary>
	/// The shift by 3 multiplies _Off by 8.
	/// </summary>
	internal static unsafe std.SessionIdIterator* AddAssign(std.SessionIdIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + ((int)((uint)_Off) << 3);
		return t;
	}

	internal static unsafe std.SessionIdIterator* SubtractAssign(std.SessionIdIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + unchecked(-8 * _Off);
		return t;
	}

	internal static unsafe std.EntryConstIterator* SubtractAssign(std.EntryConstIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + unchecked(-24 * _Off);
		return t;
	}

	internal static unsafe void CompatCheck(std.EntryConstIterator* t, std.EntryConstIterator* A_0)
	{
	}

	/// <summary>
	/// _Off 2 adds 48 bytes, two entries.
	/// </summary>
	internal static unsafe std.EntryIterator* AddAssign(std.EntryIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + _Off * 24;
		return t;
	}

	internal static unsafe std.EntryIterator* SubtractAssign(std.EntryIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + unchecked(-24 * _Off);
		return t;
	}

	/// <summary>
	/// _Off 1 moves 1200 back to 1000.
	/// </summary>
	internal static unsafe std.InterfaceIdConstIterator* SubtractAssign(std.InterfaceIdConstIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + unchecked(-200 * _Off);
		return t;
	}

	internal static unsafe void CompatCheck(std.InterfaceIdConstIterator* t, std.InterfaceIdConstIterator* A_0)
	{
	}

	/// <summary>
	/// _Off 2 adds 400 bytes, two records.
	/// </summary>
	internal static unsafe std.InterfaceIdIterator* AddAssign(std.InterfaceIdIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + _Off * 200;
		return t;
	}

	internal static unsafe std.InterfaceIdIterator* SubtractAssign(std.InterfaceIdIterator* t, int _Off)
	{
		*(int*)t = *(int*)t + unchecked(-200 * _Off);
		return t;
	}

	/// <summary>
	/// Forward and AddressOf both return their argument as is.
	/// </summary>
	internal static unsafe std.TreeValue* Forward(std.TreeValue* _Val)
	{
		return _Val;
	}

	internal static unsafe std.TreeValue* AddressOf(std.TreeValue* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Builds the wrapper without reading the generic allocator.
	/// </summary>
	internal static unsafe std.GenericWrapAllocator* InitWrapAllocator(std.GenericWrapAllocator* t, std.GenericAllocator* _Right)
	{
		return t;
	}

	internal static unsafe std.GenericAllocator* RebindAllocator(std.GenericAllocator* t, std.GenericAllocator* _Al)
	{
		return t;
	}

	/// <summary>
	/// A copy takes _Right's allocator here too.
	/// </summary>
	internal static unsafe std.MessagePointerAllocator* SelectOnCopy(std.MessagePointerAllocator* t, std.MessagePointerAllocator* _Right)
	{
		return _Right;
	}

	/// <summary>
	/// Matches the message-pointer Allocate limit.
	/// </summary>
	internal static unsafe uint MaxSize(std.MessagePointerAllocator* t)
	{
		return 1073741823U;
	}

	internal static unsafe std.TreeNodeAllocator* SelectOnCopy(std.TreeNodeAllocator* t, std.TreeNodeAllocator* _Right)
	{
		return _Right;
	}

	[SpecialName]
	internal static unsafe std.TreeNodeAllocator* InitAllocator(std.TreeNodeAllocator* t, std.TreeNodeAllocator* A_0)
	{
		return t;
	}

	internal static unsafe uint MaxSize(std.TreeNodeAllocator* t)
	{
		// Matches the tree-node Allocate limit.
		return 178956970U;
	}

	internal static unsafe std.SessionIdAllocator* SelectOnCopy(std.SessionIdAllocator* t, std.SessionIdAllocator* _Right)
	{
		return _Right;
	}

	internal static unsafe uint MaxSize(std.SessionIdAllocator* t)
	{
		// Matches the session ID Allocate limit.
		return 536870911U;
	}

	internal static unsafe std.EntryAllocator* SelectOnCopy(std.EntryAllocator* t, std.EntryAllocator* _Right)
	{
		return _Right;
	}

	internal static unsafe uint MaxSize(std.EntryAllocator* t)
	{
		// Matches the entry Allocate limit.
		return 178956970U;
	}
}
