/*
 * Manages two growable arrays of fixed-size records: local ports at 56 bytes each and remote ports
 * at 144 bytes each. It also manages a list of local-port arrays. Each array is a three-word
 * header of 32-bit addresses, read and written directly: word 0 is the first element, word 4 the
 * end of the used elements, and word 8 the end of the allocated block. Sizes, capacities and
 * element addresses are all derived from those words divided or multiplied by the element size.
 * Appends reserve space only when the used end meets the block end, and advance the used end only
 * after the new element is built. Move routines copy the header to the destination and zero the
 * source, while small handler and helper routines mostly return their first argument.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

internal partial class Module1
{
	/// <summary>
	/// Copies a remote port field by field: an 8-byte value at offset 0, 32-bit values at 8, 12 and
	/// 40, and five string members at 16, 44, 68, 92 and 116 through CopyAiPair. It returns _Dest
	/// so calls can be chained.
	/// </summary>
	internal unsafe static RemotePort* CopyRemotePort(RemotePort* _Dest, RemotePort* _Source)
	{
		*(long*)_Dest = *(long*)_Source;
		*(int*)((nint)_Dest + 8) = *(int*)((nint)_Source + 8);
		*(int*)((nint)_Dest + 12) = *(int*)((nint)_Source + 12);
		CopyAiPair((StdString*)((nint)_Dest + 16), (StdString*)((nint)_Source + 16));
		*(int*)((nint)_Dest + 40) = *(int*)((nint)_Source + 40);
		CopyAiPair((StdString*)((nint)_Dest + 44), (StdString*)((nint)_Source + 44));
		CopyAiPair((StdString*)((nint)_Dest + 68), (StdString*)((nint)_Source + 68));
		CopyAiPair((StdString*)((nint)_Dest + 92), (StdString*)((nint)_Source + 92));
		CopyAiPair((StdString*)((nint)_Dest + 116), (StdString*)((nint)_Source + 116));
		return _Dest;
	}

	/// <summary>
	/// Zeroes the three 32-bit words, leaving the same empty header state that the vector
	/// initializers produce.
	/// </summary>
	internal unsafe static void ResetArrayHeader(AllocHolder* __this)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
	}

	/// <summary>
	/// Same three-word zeroing as ResetArrayHeader, applied to a cursor.
	/// </summary>
	internal unsafe static void ResetArrayCursor(ArrayCursor* __this)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
	}

	/// <summary>
	/// Always reports true; the pointer argument is not read.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsReady(IOmneoNeighborDiscovery* __this)
	{
		return true;
	}

	internal unsafe static void NeighborDiscoveryNoOp(IOmneoNeighborDiscovery* __this)
	{
	}

	/// <summary>
	/// Returns the left operand untouched, so assigning a notification handler copies no state.
	/// </summary>
	internal unsafe static OmneoNeighborDiscoveryHelper.IOmneoNeighborDiscoveryNotificationEventHandler* AssignNotificationHandler(OmneoNeighborDiscoveryHelper.IOmneoNeighborDiscoveryNotificationEventHandler* __this, OmneoNeighborDiscoveryHelper.IOmneoNeighborDiscoveryNotificationEventHandler* _Right)
	{
		return __this;
	}

	/// <summary>
	/// Assigns through the shared host event-handler base by casting both pointers, then returns
	/// the left operand for chaining.
	/// </summary>
	internal unsafe static OmneoNeighborDiscoveryHelper.EventHandlerDelegate* AssignEventHandlerDelegate(OmneoNeighborDiscoveryHelper.EventHandlerDelegate* __this, OmneoNeighborDiscoveryHelper.EventHandlerDelegate* _Right)
	{
		AssignHostEventHandler((OcfHostInterfaceEventHelper.IEventHandler*)__this, (OcfHostInterfaceEventHelper.IEventHandler*)_Right);
		return __this;
	}

	/// <summary>
	/// Runs the delegate's destructor, then frees its memory only when bit 0 of __flags is set.
	/// Flags 0 destroys in place and flags 1 destroys and deallocates; either way the original
	/// address is returned.
	/// </summary>
	internal unsafe static void* DestroyEventHandlerDelegate(OmneoNeighborDiscoveryHelper.EventHandlerDelegate* __this, uint __flags)
	{
		DestructNeighborDiscoveryEventHandlerDelegate(__this);
		if ((__flags & 1u) != 0u)
		{
			delete((void*)__this);
		}
		return (void*)__this;
	}

	/// <summary>
	/// Returns the left operand; no fields are copied.
	/// </summary>
	internal unsafe static OmneoNeighborDiscoveryHelper* AssignNeighborDiscoveryHelper(OmneoNeighborDiscoveryHelper* __this, OmneoNeighborDiscoveryHelper* _Right)
	{
		return __this;
	}

	internal unsafe static OmneoDanteNodeHelper.IDanteNodeChangedEventHandler* AssignDanteNodeChangedHandler(OmneoDanteNodeHelper.IDanteNodeChangedEventHandler* __this, OmneoDanteNodeHelper.IDanteNodeChangedEventHandler* _Right)
	{
		return __this;
	}

	/// <summary>
	/// Same cast-and-assign pattern as AssignEventHandlerDelegate, applied to the node-changed
	/// delegate.
	/// </summary>
	internal unsafe static OmneoDanteNodeHelper.EventHandlerDelegate* AssignDanteEventHandlerDelegate(OmneoDanteNodeHelper.EventHandlerDelegate* __this, OmneoDanteNodeHelper.EventHandlerDelegate* _Right)
	{
		AssignHostEventHandler((OcfHostInterfaceEventHelper.IEventHandler*)__this, (OcfHostInterfaceEventHelper.IEventHandler*)_Right);
		return __this;
	}

	/// <summary>
	/// Mirrors DestroyEventHandlerDelegate: bit 0 of __flags decides whether memory is freed after
	/// destruction.
	/// </summary>
	internal unsafe static void* DestroyDanteEventHandlerDelegate(OmneoDanteNodeHelper.EventHandlerDelegate* __this, uint __flags)
	{
		DestructDanteEventHandlerDelegate(__this);
		if ((__flags & 1u) != 0u)
		{
			delete((void*)__this);
		}
		return (void*)__this;
	}

	internal unsafe static OmneoDanteNodeHelper* AssignDanteNodeHelper(OmneoDanteNodeHelper* __this, OmneoDanteNodeHelper* _Right)
	{
		return __this;
	}

	/// <summary>
	/// Leaves an empty vector with first, used end and block end all zero, so size and capacity
	/// both compute to 0 and IsLocalPortEmpty is true.
	/// </summary>
	internal unsafe static Element* InitLocalPortVector(Element* __this)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		return __this;
	}

	/// <summary>
	/// The allocator argument is not read; the result matches the parameterless overload.
	/// </summary>
	internal unsafe static Element* InitLocalPortVector(Element* __this, PortAllocator* _Al)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		return __this;
	}

	/// <summary>
	/// The header is zeroed before ConstructLocalPorts runs, so that routine starts from an empty
	/// vector and builds _Count elements.
	/// </summary>
	internal unsafe static Element* InitLocalPortVector(Element* __this, uint _Count)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		ConstructLocalPorts(__this, _Count);
		return __this;
	}

	/// <summary>
	/// Builds _Count copies of *_Val through ConstructLocalPortCopies after zeroing the header.
	/// </summary>
	internal unsafe static Element* InitLocalPortVector(Element* __this, uint _Count, LocalPort* _Val)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		ConstructLocalPortCopies(__this, _Count, _Val);
		return __this;
	}

	/// <summary>
	/// Same as the three-argument overload; _Al is not read.
	/// </summary>
	internal unsafe static Element* InitLocalPortVector(Element* __this, uint _Count, LocalPort* _Val, PortAllocator* _Al)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		ConstructLocalPortCopies(__this, _Count, _Val);
		return __this;
	}

	/// <summary>
	/// Zeroing first matters because MoveLocalPortVector overwrites the destination header without
	/// releasing it. Afterwards _Right is empty and this vector holds its block.
	/// </summary>
	internal unsafe static Element* InitLocalPortVectorFrom(Element* __this, Element* _Right)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		MoveLocalPortVector(__this, _Right);
		return __this;
	}

	internal unsafe static Element* InitLocalPortVectorFrom(Element* __this, Element* _Right, PortAllocator* _Al)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		MoveLocalPortVector(__this, _Right);
		return __this;
	}

	/// <summary>
	/// The self-check keeps TidyLocalPortVector from freeing the very block that would then be
	/// moved from itself. Otherwise the old contents are tidied before taking over _Right's block.
	/// </summary>
	internal unsafe static Element* AssignLocalPortVector(Element* __this, Element* _Right)
	{
		if ((nint)__this != (nint)_Right)
		{
			TidyLocalPortVector(__this);
			MoveLocalPortVector(__this, _Right);
		}
		return __this;
	}

	/// <summary>
	/// Swaps container bookkeeping through SwapAllContainers, copies the three header words, then
	/// zeroes _Right so only this header refers to the block. Any block this vector held before is
	/// overwritten without release, which is why callers zero or tidy it first.
	/// </summary>
	internal unsafe static void MoveLocalPortVector(Element* __this, Element* _Right)
	{
		SwapAllContainers((std._Container_base0*)__this, (std._Container_base0*)_Right);
		*(int*)__this = *(int*)_Right;
		*(int*)((nint)__this + 4) = *(int*)((nint)_Right + 4);
		*(int*)((nint)__this + 8) = *(int*)((nint)_Right + 8);
		*(int*)_Right = 0;
		*(int*)((nint)_Right + 4) = 0;
		*(int*)((nint)_Right + 8) = 0;
	}

	/// <summary>
	/// Appends a copy of *_Val at the used end. A source inside this vector is first turned into an
	/// element index, and the address is rebuilt from that index after any reserve, so the copy
	/// reads the current buffer even if ReserveLocalPortSpace moves it. Example: first 1000 and
	/// _Val 1112 give index 2, so the source becomes first plus 112.
	/// </summary>
	internal unsafe static void AppendLocalPort(Element* __this, LocalPort* _Val)
	{
		uint _Oldlast = (uint)(*(int*)((nint)__this + 4));
		int _Inside;
		// Inside means first <= _Val < used end, compared as unsigned addresses.
		if (!((nuint)(nint)_Val >= _Oldlast) && !((uint)(*(int*)__this) > (nuint)(nint)_Val))
		{
			_Inside = 1;
		}
		else
		{
			_Inside = 0;
		}
		if ((byte)_Inside != 0)
		{
			nint _Index = ((nint)_Val - *(int*)__this) / 56;
			// Space is reserved only when the used end has reached the block end, that is, when no
			// free slot remains.
			if ((int)_Oldlast == *(int*)((nint)__this + 8))
			{
				ReserveLocalPortSpace(__this, 1u);
			}
			LocalPort* _Src = (LocalPort*)(_Index * 56 + *(int*)__this);
			LocalPort* _Mid = (LocalPort*)(*(int*)((nint)__this + 4));
			LocalPort* _Ptr_container = _Mid;
			bool _Constructed = false;
			// If construction throws, _Constructed stays false and the finally block calls the
			// two-pointer delete on the slot. The used end moves only after success, so a failed
			// append leaves the size unchanged.
			try
			{
				if (_Mid != null)
				{
					ConstructLocalPort(_Mid, _Src);
				}
				_Constructed = true;
			}
			finally
			{
				if (!_Constructed)
				{
					delete((void*)_Ptr_container, (void*)_Mid);
				}
			}
			*(int*)((nint)__this + 4) = *(int*)((nint)__this + 4) + 56;
		}
		else
		{
			// A value outside the vector is not affected by a reallocation, so it is copied
			// straight from _Val.
			if ((int)_Oldlast == *(int*)((nint)__this + 8))
			{
				ReserveLocalPortSpace(__this, 1u);
			}
			LocalPort* _Mid = (LocalPort*)(*(int*)((nint)__this + 4));
			LocalPort* _Ptr_container = _Mid;
			bool _Constructed = false;
			try
			{
				if (_Mid != null)
				{
					ConstructLocalPort(_Mid, _Val);
				}
				_Constructed = true;
			}
			finally
			{
				if (!_Constructed)
				{
					delete((void*)_Ptr_container, (void*)_Mid);
				}
			}
			*(int*)((nint)__this + 4) = *(int*)((nint)__this + 4) + 56;
		}
	}

	/// <summary>
	/// Forwards to InsertLocalPortCore, which fills *_Result_0, and returns that same pointer.
	/// </summary>
	internal unsafe static LocalPortCursor* InsertLocalPortAt(Element* __this, LocalPortCursor* _Result_0, LocalPortPosition _Where, LocalPort* _Val)
	{
		InsertLocalPortCore(__this, _Result_0, _Where, _Val);
		return _Result_0;
	}

	/// <summary>
	/// Delegates entirely to TidyLocalPortVector.
	/// </summary>
	internal unsafe static void ReleaseLocalPortVector(Element* __this)
	{
		TidyLocalPortVector(__this);
	}

	/// <summary>
	/// Capacity in elements is (block end − first) / 56. Example: first 1000 and block end 1560
	/// give 10.
	/// </summary>
	internal unsafe static uint GetLocalPortCapacity(Element* __this)
	{
		return (uint)((*(int*)((nint)__this + 8) - *(int*)__this) / 56);
	}

	/// <summary>
	/// Free slots are (block end − used end) / 56. Example: used end 1336 and block end 1560 give
	/// 4.
	/// </summary>
	internal unsafe static uint GetLocalPortFreeCount(Element* __this)
	{
		return (uint)((*(int*)((nint)__this + 8) - *(int*)((nint)__this + 4)) / 56);
	}

	/// <summary>
	/// Returns 1 while at least one free slot remains and 0 when the used end equals the block end,
	/// the same condition that makes appends reserve.
	/// </summary>
	internal unsafe static uint GetLocalPortCapacityFlag(Element* __this)
	{
		int _V5;
		if (*(int*)((nint)__this + 8) == *(int*)((nint)__this + 4))
		{
			_V5 = 0;
		}
		else
		{
			_V5 = 1;
		}
		return (uint)_V5;
	}

	/// <summary>
	/// Begin cursors and positions store the first-element address while end ones store the used
	/// end, so an empty vector yields equal begin and end.
	/// </summary>
	internal unsafe static LocalPortCursor* GetLocalPortBeginCursor(Element* __this, LocalPortCursor* _Result_0)
	{
		*(int*)_Result_0 = *(int*)__this;
		return _Result_0;
	}

	internal unsafe static LocalPortPosition* GetLocalPortBeginPosition(Element* __this, LocalPortPosition* _Result_0)
	{
		*(int*)_Result_0 = *(int*)__this;
		return _Result_0;
	}

	internal unsafe static LocalPortCursor* GetLocalPortEndCursor(Element* __this, LocalPortCursor* _Result_0)
	{
		*(int*)_Result_0 = *(int*)((nint)__this + 4);
		return _Result_0;
	}

	internal unsafe static LocalPortPosition* GetLocalPortEndPosition(Element* __this, LocalPortPosition* _Result_0)
	{
		*(int*)_Result_0 = *(int*)((nint)__this + 4);
		return _Result_0;
	}

	internal unsafe static LocalPortPosition* GetLocalPortStartPosition(Element* __this, LocalPortPosition* _Result_0)
	{
		*(int*)_Result_0 = *(int*)__this;
		return _Result_0;
	}

	internal unsafe static LocalPortPosition* GetLocalPortFinishPosition(Element* __this, LocalPortPosition* _Result_0)
	{
		*(int*)_Result_0 = *(int*)((nint)__this + 4);
		return _Result_0;
	}

	/// <summary>
	/// Does nothing when the vector is already full. An empty vector is tidied rather than
	/// reallocated to zero; otherwise storage is reallocated to the current size. Example: first
	/// 2000 and used end 2112 reallocate to 2 elements.
	/// </summary>
	internal unsafe static void ShrinkLocalPortToFit(Element* __this)
	{
		uint _Last = (uint)(*(int*)((nint)__this + 4));
		if (*(int*)((nint)__this + 8) != (int)_Last)
		{
			uint _First = (uint)(*(int*)__this);
			if (_First == _Last)
			{
				TidyLocalPortVector(__this);
			}
			else
			{
				ReallocateLocalPorts(__this, (uint)((int)(_Last - _First) / 56));
			}
		}
	}

	/// <summary>
	/// Element count is (used end − first) / 56.
	/// </summary>
	internal unsafe static uint GetLocalPortSize(Element* __this)
	{
		return (uint)((*(int*)((nint)__this + 4) - *(int*)__this) / 56);
	}

	/// <summary>
	/// Fixed upper bound on the element count, also the ceiling used by CalculateLocalPortGrowth.
	/// </summary>
	internal unsafe static uint GetLocalPortMaxSize(Element* __this)
	{
		return 76695844u;
	}

	/// <summary>
	/// Empty exactly when first equals used end, which includes the all-zero header.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsLocalPortEmpty(Element* __this)
	{
		return (byte)(*(int*)__this == *(int*)((nint)__this + 4) ? 1 : 0) != 0;
	}

	/// <summary>
	/// Returns the caller's result buffer without writing to it.
	/// </summary>
	internal unsafe static PortAllocator* GetPortAllocator(Element* __this, PortAllocator* _Result_0)
	{
		return _Result_0;
	}

	/// <summary>
	/// Performs no bounds check: the address is first + _Pos * 56 in 32-bit arithmetic. Example:
	/// _Pos 3 gives first + 168, which is meaningful only when _Pos is below GetLocalPortSize.
	/// </summary>
	internal unsafe static LocalPort* GetLocalPortAt(Element* __this, uint _Pos)
	{
		return (LocalPort*)((int)(_Pos * 56u) + *(int*)__this);
	}

	internal unsafe static LocalPort* GetLocalPortAtPosition(Element* __this, uint _Pos)
	{
		return (LocalPort*)((int)(_Pos * 56u) + *(int*)__this);
	}

	/// <summary>
	/// Returns the first-element address, which is zero for a never-filled vector.
	/// </summary>
	internal unsafe static LocalPort* GetLocalPortFirst(Element* __this)
	{
		return (LocalPort*)(*(int*)__this);
	}

	internal unsafe static LocalPort* GetLocalPortFirstPointer(Element* __this)
	{
		return (LocalPort*)(*(int*)__this);
	}

	internal unsafe static LocalPort* GetLocalPortBegin(Element* __this)
	{
		return (LocalPort*)(*(int*)__this);
	}

	internal unsafe static LocalPort* GetLocalPortBeginPointer(Element* __this)
	{
		return (LocalPort*)(*(int*)__this);
	}

	/// <summary>
	/// Same in-vector source handling and failure rollback as AppendLocalPort: builds the new
	/// element at the used end, then advances it by 56 bytes.
	/// </summary>
	internal unsafe static void EmplaceLocalPort(Element* __this, LocalPort* _Val)
	{
		uint _Oldlast = (uint)(*(int*)((nint)__this + 4));
		int _Inside;
		if (!((nuint)(nint)_Val >= _Oldlast) && !((uint)(*(int*)__this) > (nuint)(nint)_Val))
		{
			_Inside = 1;
		}
		else
		{
			_Inside = 0;
		}
		if ((byte)_Inside != 0)
		{
			nint _Index = ((nint)_Val - *(int*)__this) / 56;
			if ((int)_Oldlast == *(int*)((nint)__this + 8))
			{
				ReserveLocalPortSpace(__this, 1u);
			}
			LocalPort* _Src = (LocalPort*)(_Index * 56 + *(int*)__this);
			LocalPort* _Mid = (LocalPort*)(*(int*)((nint)__this + 4));
			LocalPort* _Ptr_container = _Mid;
			bool _Constructed = false;
			try
			{
				if (_Mid != null)
				{
					ConstructLocalPort(_Mid, _Src);
				}
				_Constructed = true;
			}
			finally
			{
				if (!_Constructed)
				{
					delete((void*)_Ptr_container, (void*)_Mid);
				}
			}
			*(int*)((nint)__this + 4) = *(int*)((nint)__this + 4) + 56;
		}
		else
		{
			if ((int)_Oldlast == *(int*)((nint)__this + 8))
			{
				ReserveLocalPortSpace(__this, 1u);
			}
			LocalPort* _Mid = (LocalPort*)(*(int*)((nint)__this + 4));
			LocalPort* _Ptr_container = _Mid;
			bool _Constructed = false;
			try
			{
				if (_Mid != null)
				{
					ConstructLocalPort(_Mid, _Val);
				}
				_Constructed = true;
			}
			finally
			{
				if (!_Constructed)
				{
					delete((void*)_Ptr_container, (void*)_Mid);
				}
			}
			*(int*)((nint)__this + 4) = *(int*)((nint)__this + 4) + 56;
		}
	}

	/// <summary>
	/// Delegates wholly to AssignLocalPortCopies with the same count and value.
	/// </summary>
	internal unsafe static void AppendLocalPorts(Element* __this, uint _Count, LocalPort* _Val)
	{
		AssignLocalPortCopies(__this, _Count, _Val);
	}

	/// <summary>
	/// Inserts one copy of *_Val at _Where through InsertLocalPortCopies and returns the filled
	/// cursor.
	/// </summary>
	internal unsafe static LocalPortCursor* EmplaceLocalPortAt(Element* __this, LocalPortCursor* _Result_0, LocalPortPosition _Where, LocalPort* _Val)
	{
		InsertLocalPortCopies(__this, _Result_0, _Where, 1u, _Val);
		return _Result_0;
	}

	internal unsafe static LocalPortCursor* InsertLocalPortsAt(Element* __this, LocalPortCursor* _Result_0, LocalPortPosition _Where, uint _Count, LocalPort* _Val)
	{
		InsertLocalPortCopies(__this, _Result_0, _Where, _Count, _Val);
		return _Result_0;
	}

	/// <summary>
	/// Exchanges all three header words plus container bookkeeping; the identical-pointer check
	/// skips the work when both arguments are the same vector.
	/// </summary>
	internal unsafe static void SwapLocalPortVector(Element* __this, Element* _Right)
	{
		if ((nint)__this != (nint)_Right)
		{
			SwapAllContainers((std._Container_base0*)__this, (std._Container_base0*)_Right);
			int _Temp = *(int*)__this;
			*(int*)__this = *(int*)_Right;
			*(int*)_Right = _Temp;
			int _Temp_1 = *(int*)((nint)__this + 4);
			*(int*)((nint)__this + 4) = *(int*)((nint)_Right + 4);
			*(int*)((nint)_Right + 4) = _Temp_1;
			int _Temp_2 = *(int*)((nint)__this + 8);
			*(int*)((nint)__this + 8) = *(int*)((nint)_Right + 8);
			*(int*)((nint)_Right + 8) = _Temp_2;
		}
	}

	/// <summary>
	/// Proposes a capacity 1.5 times the current one, raised to _Count when that is larger.
	/// Example: capacity 10 gives 15, but _Count 20 gives 20. If adding half the capacity would
	/// pass the max-size bound, the geometric value becomes 0 and _Count is returned.
	/// </summary>
	internal unsafe static uint CalculateLocalPortGrowth(Element* __this, uint _Count)
	{
		uint _Capacity = (uint)((*(int*)((nint)__this + 8) - *(int*)__this) / 56);
		uint _Geometric = _Capacity >> 1;
		uint _Max = ((76695844u - _Geometric < _Capacity) ? (0u) : (_Geometric + _Capacity));
		uint _Capacity_sum_guarded = ((_Max >= _Count) ? (_Max) : (_Count));
		return _Capacity_sum_guarded;
	}

	/// <summary>
	/// Same first &lt;= _Ptr &lt; used end test that the append routines use to detect a source
	/// inside the vector.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsLocalPortInsideVector(Element* __this, LocalPort* _Ptr)
	{
		int _Inside;
		if (!((nuint)(nint)_Ptr >= (uint)(*(int*)((nint)__this + 4))) && !((uint)(*(int*)__this) > (nuint)(nint)_Ptr))
		{
			_Inside = 1;
		}
		else
		{
			_Inside = 0;
		}
		return (byte)_Inside != 0;
	}

	internal unsafe static void DestroyLocalPortRange(Element* __this, LocalPort* _First, LocalPort* _Last)
	{
	}

	internal unsafe static PortAllocator* AssignPortAllocator(PortAllocator* __this)
	{
		return __this;
	}

	/// <summary>
	/// Zeroes the three words; the allocator argument is not read.
	/// </summary>
	internal unsafe static LocalPortContainerBase* InitLocalPortContainerBase(LocalPortContainerBase* __this, PortAllocator* _Al)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		return __this;
	}

	internal unsafe static void ReleaseLocalPortContainerBase(LocalPortContainerBase* __this, LocalPortAllocator* _Parent)
	{
	}

	internal unsafe static void AssignLocalPortContainerBase(LocalPortContainerBase* __this, LocalPortContainerBase* _Right)
	{
	}

	internal unsafe static LocalPortAllocator* GetLocalPortBaseRef(LocalPortContainerBase* __this, LocalPortAllocator* _Result_0)
	{
		return _Result_0;
	}

	internal unsafe static LocalPortVectorHeader* InitLocalPortVectorHeader(LocalPortVectorHeader* __this)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		return __this;
	}

	/// <summary>
	/// Remote vectors use the same three-word header as local ones, but with 144-byte elements;
	/// this overload leaves all three words zero.
	/// </summary>
	internal unsafe static Node* InitRemotePortVector(Node* __this)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		return __this;
	}

	internal unsafe static Node* InitRemotePortVector(Node* __this, PortMarker* _Al)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		return __this;
	}

	/// <summary>
	/// Zeroes the header, then ConstructRemotePorts builds _Count elements.
	/// </summary>
	internal unsafe static Node* InitRemotePortVector(Node* __this, uint _Count)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		ConstructRemotePorts(__this, _Count);
		return __this;
	}

	/// <summary>
	/// Builds _Count copies of *_Val via ConstructRemotePortCopies on a zeroed header.
	/// </summary>
	internal unsafe static Node* InitRemotePortVector(Node* __this, uint _Count, RemotePort* _Val)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		ConstructRemotePortCopies(__this, _Count, _Val);
		return __this;
	}

	internal unsafe static Node* InitRemotePortVector(Node* __this, uint _Count, RemotePort* _Val, PortMarker* _Al)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		ConstructRemotePortCopies(__this, _Count, _Val);
		return __this;
	}

	/// <summary>
	/// Zeroes the header, then moves, leaving _Right empty.
	/// </summary>
	internal unsafe static Node* InitRemotePortVectorFrom(Node* __this, Node* _Right)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		MoveRemotePortVector(__this, _Right);
		return __this;
	}

	internal unsafe static Node* InitRemotePortVectorFrom(Node* __this, Node* _Right, PortMarker* _Al)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		MoveRemotePortVector(__this, _Right);
		return __this;
	}

	/// <summary>
	/// Frees the old contents with ReleaseRemotePortVector, which destroys each element and the
	/// block, before the move takes over _Right's block.
	/// </summary>
	internal unsafe static Node* AssignRemotePortVector(Node* __this, Node* _Right)
	{
		if ((nint)__this != (nint)_Right)
		{
			ReleaseRemotePortVector(__this);
			MoveRemotePortVector(__this, _Right);
		}
		return __this;
	}

	/// <summary>
	/// Same transfer as MoveLocalPortVector: the header is copied and the source zeroed, and the
	/// destination's prior block is not released.
	/// </summary>
	internal unsafe static void MoveRemotePortVector(Node* __this, Node* _Right)
	{
		SwapAllContainers((std._Container_base0*)__this, (std._Container_base0*)_Right);
		*(int*)__this = *(int*)_Right;
		*(int*)((nint)__this + 4) = *(int*)((nint)_Right + 4);
		*(int*)((nint)__this + 8) = *(int*)((nint)_Right + 8);
		*(int*)_Right = 0;
		*(int*)((nint)_Right + 4) = 0;
		*(int*)((nint)_Right + 8) = 0;
	}

	/// <summary>
	/// Mirrors AppendLocalPort with 144-byte elements. A source inside the vector is turned into an
	/// index before ReserveRemotePortSpace and re-derived after it. The used end advances by 144
	/// only after ConstructRemotePort succeeds.
	/// </summary>
	internal unsafe static void AppendRemotePort(Node* __this, RemotePort* _Val)
	{
		uint _Oldlast = (uint)(*(int*)((nint)__this + 4));
		int _Inside;
		if (!((nuint)(nint)_Val >= _Oldlast) && !((uint)(*(int*)__this) > (nuint)(nint)_Val))
		{
			_Inside = 1;
		}
		else
		{
			_Inside = 0;
		}
		if ((byte)_Inside != 0)
		{
			// Example: first 5000 and _Val 5288 give index 2.
			nint _Index = ((nint)_Val - *(int*)__this) / 144;
			if ((int)_Oldlast == *(int*)((nint)__this + 8))
			{
				ReserveRemotePortSpace(__this, 1u);
			}
			RemotePort* _Src = (RemotePort*)(_Index * 144 + *(int*)__this);
			RemotePort* _Mid = (RemotePort*)(*(int*)((nint)__this + 4));
			RemotePort* _Ptr_container = _Mid;
			bool _Constructed = false;
			try
			{
				if (_Mid != null)
				{
					ConstructRemotePort(_Mid, _Src);
				}
				_Constructed = true;
			}
			finally
			{
				if (!_Constructed)
				{
					delete((void*)_Ptr_container, (void*)_Mid);
				}
			}
			*(int*)((nint)__this + 4) = *(int*)((nint)__this + 4) + 144;
		}
		else
		{
			if ((int)_Oldlast == *(int*)((nint)__this + 8))
			{
				ReserveRemotePortSpace(__this, 1u);
			}
			RemotePort* _Mid = (RemotePort*)(*(int*)((nint)__this + 4));
			RemotePort* _Ptr_container = _Mid;
			bool _Constructed = false;
			try
			{
				if (_Mid != null)
				{
					ConstructRemotePort(_Mid, _Val);
				}
				_Constructed = true;
			}
			finally
			{
				if (!_Constructed)
				{
					delete((void*)_Ptr_container, (void*)_Mid);
				}
			}
			*(int*)((nint)__this + 4) = *(int*)((nint)__this + 4) + 144;
		}
	}

	/// <summary>
	/// Forwards to InsertRemotePortCore and returns the caller's cursor.
	/// </summary>
	internal unsafe static RemotePortCursor* InsertRemotePortAt(Node* __this, RemotePortCursor* _Result_0, RemotePortPosition _Where, RemotePort* _Val)
	{
		InsertRemotePortCore(__this, _Result_0, _Where, _Val);
		return _Result_0;
	}

	/// <summary>
	/// Appends a default-constructed remote port, reserving one slot first when none is free. A
	/// throwing constructor leaves the size unchanged through the same finally rollback.
	/// </summary>
	internal unsafe static void AppendDefaultRemotePort(Node* __this)
	{
		if (*(int*)((nint)__this + 4) == *(int*)((nint)__this + 8))
		{
			ReserveRemotePortSpace(__this, 1u);
		}
		RemotePort* _Mid = (RemotePort*)(*(int*)((nint)__this + 4));
		RemotePort* _Ptr_container = _Mid;
		bool _Constructed = false;
		try
		{
			if (_Mid != null)
			{
				ConstructRemotePort(_Mid);
			}
			_Constructed = true;
		}
		finally
		{
			if (!_Constructed)
			{
				delete((void*)_Ptr_container, (void*)_Mid);
			}
		}
		*(int*)((nint)__this + 4) = *(int*)((nint)__this + 4) + 144;
	}

	/// <summary>
	/// Goes through ReleaseRemotePortVector, so clearing also frees the block and drops capacity to
	/// 0, not just the elements.
	/// </summary>
	internal unsafe static void ClearRemotePortVector(Node* __this)
	{
		ReleaseRemotePortVector(__this);
	}

	/// <summary>
	/// Capacity is (block end − first) / 144. Example: first 5000 and block end 6440 give 10.
	/// </summary>
	internal unsafe static uint GetRemotePortCapacity(Node* __this)
	{
		return (uint)((*(int*)((nint)__this + 8) - *(int*)__this) / 144);
	}

	/// <summary>
	/// Free slots are (block end − used end) / 144.
	/// </summary>
	internal unsafe static uint GetRemotePortFreeCount(Node* __this)
	{
		return (uint)((*(int*)((nint)__this + 8) - *(int*)((nint)__this + 4)) / 144);
	}

	/// <summary>
	/// Returns 1 while a free slot remains and 0 when full.
	/// </summary>
	internal unsafe static uint GetRemotePortCapacityFlag(Node* __this)
	{
		int _V5;
		if (*(int*)((nint)__this + 8) == *(int*)((nint)__this + 4))
		{
			_V5 = 0;
		}
		else
		{
			_V5 = 1;
		}
		return (uint)_V5;
	}

	/// <summary>
	/// Begin cursors and positions hold the first address, while end ones hold the used end.
	/// </summary>
	internal unsafe static RemotePortCursor* GetRemotePortBeginCursor(Node* __this, RemotePortCursor* _Result_0)
	{
		*(int*)_Result_0 = *(int*)__this;
		return _Result_0;
	}

	internal unsafe static RemotePortPosition* GetRemotePortBeginPosition(Node* __this, RemotePortPosition* _Result_0)
	{
		*(int*)_Result_0 = *(int*)__this;
		return _Result_0;
	}

	internal unsafe static RemotePortCursor* GetRemotePortEndCursor(Node* __this, RemotePortCursor* _Result_0)
	{
		*(int*)_Result_0 = *(int*)((nint)__this + 4);
		return _Result_0;
	}

	internal unsafe static RemotePortPosition* GetRemotePortEndPosition(Node* __this, RemotePortPosition* _Result_0)
	{
		*(int*)_Result_0 = *(int*)((nint)__this + 4);
		return _Result_0;
	}

	internal unsafe static RemotePortPosition* GetRemotePortStartPosition(Node* __this, RemotePortPosition* _Result_0)
	{
		*(int*)_Result_0 = *(int*)__this;
		return _Result_0;
	}

	internal unsafe static RemotePortPosition* GetRemotePortFinishPosition(Node* __this, RemotePortPosition* _Result_0)
	{
		*(int*)_Result_0 = *(int*)((nint)__this + 4);
		return _Result_0;
	}

	/// <summary>
	/// Same three cases as ShrinkLocalPortToFit: a full vector is left alone, an empty one has its
	/// block released, and otherwise it is reallocated to its size. Example: 288 used bytes become
	/// 2 elements.
	/// </summary>
	internal unsafe static void ShrinkRemotePortToFit(Node* __this)
	{
		uint _Last = (uint)(*(int*)((nint)__this + 4));
		if (*(int*)((nint)__this + 8) != (int)_Last)
		{
			uint _First = (uint)(*(int*)__this);
			if (_First == _Last)
			{
				ReleaseRemotePortVector(__this);
			}
			else
			{
				ReallocateRemotePorts(__this, (uint)((int)(_Last - _First) / 144));
			}
		}
	}

	/// <summary>
	/// Element count is (used end − first) / 144.
	/// </summary>
	internal unsafe static uint GetRemotePortSize(Node* __this)
	{
		return (uint)((*(int*)((nint)__this + 4) - *(int*)__this) / 144);
	}

	/// <summary>
	/// Fixed upper bound, also the ceiling in CalculateRemotePortGrowth.
	/// </summary>
	internal unsafe static uint GetRemotePortMaxSize(Node* __this)
	{
		return 29826161u;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsRemotePortEmpty(Node* __this)
	{
		return (byte)(*(int*)__this == *(int*)((nint)__this + 4) ? 1 : 0) != 0;
	}

	internal unsafe static PortMarker* GetRemotePortAllocator(Node* __this, PortMarker* _Result_0)
	{
		return _Result_0;
	}

	/// <summary>
	/// Unchecked address first + _Pos * 144. Example: _Pos 2 gives first + 288.
	/// </summary>
	internal unsafe static RemotePort* GetRemotePortAt(Node* __this, uint _Pos)
	{
		return (RemotePort*)((int)(_Pos * 144u) + *(int*)__this);
	}

	internal unsafe static RemotePort* GetRemotePortAtPosition(Node* __this, uint _Pos)
	{
		return (RemotePort*)((int)(_Pos * 144u) + *(int*)__this);
	}

	internal unsafe static RemotePort* GetRemotePortFirst(Node* __this)
	{
		return (RemotePort*)(*(int*)__this);
	}

	internal unsafe static RemotePort* GetRemotePortFirstPointer(Node* __this)
	{
		return (RemotePort*)(*(int*)__this);
	}

	internal unsafe static RemotePort* GetRemotePortBegin(Node* __this)
	{
		return (RemotePort*)(*(int*)__this);
	}

	internal unsafe static RemotePort* GetRemotePortBeginPointer(Node* __this)
	{
		return (RemotePort*)(*(int*)__this);
	}

	/// <summary>
	/// Same steps as AppendRemotePort, including the index re-derivation and rollback.
	/// </summary>
	internal unsafe static void EmplaceRemotePort(Node* __this, RemotePort* _Val)
	{
		uint _Oldlast = (uint)(*(int*)((nint)__this + 4));
		int _Inside;
		if (!((nuint)(nint)_Val >= _Oldlast) && !((uint)(*(int*)__this) > (nuint)(nint)_Val))
		{
			_Inside = 1;
		}
		else
		{
			_Inside = 0;
		}
		if ((byte)_Inside != 0)
		{
			nint _Index = ((nint)_Val - *(int*)__this) / 144;
			if ((int)_Oldlast == *(int*)((nint)__this + 8))
			{
				ReserveRemotePortSpace(__this, 1u);
			}
			RemotePort* _Src = (RemotePort*)(_Index * 144 + *(int*)__this);
			RemotePort* _Mid = (RemotePort*)(*(int*)((nint)__this + 4));
			RemotePort* _Ptr_container = _Mid;
			bool _Constructed = false;
			try
			{
				if (_Mid != null)
				{
					ConstructRemotePort(_Mid, _Src);
				}
				_Constructed = true;
			}
			finally
			{
				if (!_Constructed)
				{
					delete((void*)_Ptr_container, (void*)_Mid);
				}
			}
			*(int*)((nint)__this + 4) = *(int*)((nint)__this + 4) + 144;
		}
		else
		{
			if ((int)_Oldlast == *(int*)((nint)__this + 8))
			{
				ReserveRemotePortSpace(__this, 1u);
			}
			RemotePort* _Mid = (RemotePort*)(*(int*)((nint)__this + 4));
			RemotePort* _Ptr_container = _Mid;
			bool _Constructed = false;
			try
			{
				if (_Mid != null)
				{
					ConstructRemotePort(_Mid, _Val);
				}
				_Constructed = true;
			}
			finally
			{
				if (!_Constructed)
				{
					delete((void*)_Ptr_container, (void*)_Mid);
				}
			}
			*(int*)((nint)__this + 4) = *(int*)((nint)__this + 4) + 144;
		}
	}

	/// <summary>
	/// Does nothing on an empty vector. Otherwise it destroys the element at used end − 144 and
	/// only then moves the used end back by 144, so size drops by one and capacity is unchanged.
	/// </summary>
	internal unsafe static void PopBackRemotePort(Node* __this)
	{
		uint _Last = (uint)(*(int*)((nint)__this + 4));
		if ((byte)(*(int*)__this == (int)_Last ? 1 : 0) == 0)
		{
			DestroyRemotePort((RemotePort*)(_Last - 144u));
			*(int*)((nint)__this + 4) = *(int*)((nint)__this + 4) + -144;
		}
	}

	/// <summary>
	/// Delegates wholly to AssignRemotePortCopies.
	/// </summary>
	internal unsafe static void AppendRemotePorts(Node* __this, uint _Count, RemotePort* _Val)
	{
		AssignRemotePortCopies(__this, _Count, _Val);
	}

	/// <summary>
	/// Inserts one copy at _Where through InsertRemotePortCopies.
	/// </summary>
	internal unsafe static RemotePortCursor* InsertSingleRemotePortAt(Node* __this, RemotePortCursor* _Result_0, RemotePortPosition _Where, RemotePort* _Val)
	{
		InsertRemotePortCopies(__this, _Result_0, _Where, 1u, _Val);
		return _Result_0;
	}

	internal unsafe static RemotePortCursor* InsertRemotePortsAt(Node* __this, RemotePortCursor* _Result_0, RemotePortPosition _Where, uint _Count, RemotePort* _Val)
	{
		InsertRemotePortCopies(__this, _Result_0, _Where, _Count, _Val);
		return _Result_0;
	}

	/// <summary>
	/// Orphans outstanding container references, destroys every element and resets the used end to
	/// first. The block is kept, so size becomes 0 while capacity stays.
	/// </summary>
	internal unsafe static void DestroyRemotePortElements(Node* __this)
	{
		OrphanAllContainers((std._Container_base0*)__this);
		DestroyRemotePortRange(__this, (RemotePort*)(*(int*)__this), (RemotePort*)(*(int*)((nint)__this + 4)));
		*(int*)((nint)__this + 4) = *(int*)__this;
	}

	/// <summary>
	/// Exchanges the three header words and container bookkeeping, skipping the work when both
	/// arguments are the same vector.
	/// </summary>
	internal unsafe static void SwapRemotePortVector(Node* __this, Node* _Right)
	{
		if ((nint)__this != (nint)_Right)
		{
			SwapAllContainers((std._Container_base0*)__this, (std._Container_base0*)_Right);
			int _Temp = *(int*)__this;
			*(int*)__this = *(int*)_Right;
			*(int*)_Right = _Temp;
			int _Temp_1 = *(int*)((nint)__this + 4);
			*(int*)((nint)__this + 4) = *(int*)((nint)_Right + 4);
			*(int*)((nint)_Right + 4) = _Temp_1;
			int _Temp_2 = *(int*)((nint)__this + 8);
			*(int*)((nint)__this + 8) = *(int*)((nint)_Right + 8);
			*(int*)((nint)_Right + 8) = _Temp_2;
		}
	}

	/// <summary>
	/// Destroys each element from _First up to but excluding _Last in 144-byte steps, and the
	/// up-front comparison makes an empty range a no-op. Example: 5000 to 5288 destroys the
	/// elements at 5000 and 5144. _Last must lie a whole number of steps from _First, or the loop
	/// never meets it.
	/// </summary>
	internal unsafe static void DestroyRemotePortRange(Node* __this, RemotePort* _First, RemotePort* _Last)
	{
		RemotePort* _P_0 = _First;
		if ((nint)_First != (nint)_Last)
		{
			do
			{
				DestroyRemotePort(_P_0);
				_P_0 = (RemotePort*)((nint)_P_0 + 144);
			}
			while ((nint)_P_0 != (nint)_Last);
		}
	}

	/// <summary>
	/// Same 1.5× rule as CalculateLocalPortGrowth against the remote bound. Example: capacity 4
	/// proposes 6; _Count wins when it is larger or when the sum would exceed the bound.
	/// </summary>
	internal unsafe static uint CalculateRemotePortGrowth(Node* __this, uint _Count)
	{
		uint _Capacity = (uint)((*(int*)((nint)__this + 8) - *(int*)__this) / 144);
		uint _Geometric = _Capacity >> 1;
		uint _Max = ((29826161u - _Geometric < _Capacity) ? (0u) : (_Geometric + _Capacity));
		uint _Capacity_sum_guarded = ((_Max >= _Count) ? (_Max) : (_Count));
		return _Capacity_sum_guarded;
	}

	/// <summary>
	/// Same half-open first &lt;= _Ptr &lt; used end test as the local version.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsRemotePortInsideVector(Node* __this, RemotePort* _Ptr)
	{
		int _Inside;
		if (!((nuint)(nint)_Ptr >= (uint)(*(int*)((nint)__this + 4))) && !((uint)(*(int*)__this) > (nuint)(nint)_Ptr))
		{
			_Inside = 1;
		}
		else
		{
			_Inside = 0;
		}
		return (byte)_Inside != 0;
	}

	/// <summary>
	/// Acts only when first is non-zero, so an empty header or a second call is a no-op. Otherwise
	/// it orphans references, destroys all elements, frees the block and zeroes all three words.
	/// </summary>
	internal unsafe static void ReleaseRemotePortVector(Node* __this)
	{
		if (*(int*)__this != 0)
		{
			OrphanAllContainers((std._Container_base0*)__this);
			DestroyRemotePortRange(__this, (RemotePort*)(*(int*)__this), (RemotePort*)(*(int*)((nint)__this + 4)));
			delete((void*)(*(int*)__this));
			*(int*)__this = 0;
			*(int*)((nint)__this + 4) = 0;
			*(int*)((nint)__this + 8) = 0;
		}
	}

	internal unsafe static void ReleaseRemotePortRange(Node* __this, RemotePort* _First, RemotePort* _Last)
	{
	}

	internal unsafe static PortMarker* AssignRemotePortAllocator(PortMarker* __this)
	{
		return __this;
	}

	/// <summary>
	/// Zeroes the three words; the marker argument is not read.
	/// </summary>
	internal unsafe static RemotePortContainerBase* InitRemotePortContainerBase(RemotePortContainerBase* __this, PortMarker* _Al)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		return __this;
	}

	internal unsafe static void ReleaseRemotePortContainerBase(RemotePortContainerBase* __this, RemotePortAllocator* _Parent)
	{
	}

	internal unsafe static void AssignRemotePortContainerBase(RemotePortContainerBase* __this, RemotePortContainerBase* _Right)
	{
	}

	internal unsafe static RemotePortAllocator* GetRemotePortBaseRef(RemotePortContainerBase* __this, RemotePortAllocator* _Result_0)
	{
		return _Result_0;
	}

	internal unsafe static VectorListHeader* InitVectorListHeader(VectorListHeader* __this)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		return __this;
	}

	/// <summary>
	/// A list of local-port vectors starts from the same zeroed three-word header.
	/// </summary>
	internal unsafe static LocalPortVectorList* InitLocalPortVectorList(LocalPortVectorList* __this)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		return __this;
	}

	internal unsafe static LocalPortVectorList* InitLocalPortVectorList(LocalPortVectorList* __this, Allocator* _Al)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		return __this;
	}

	/// <summary>
	/// ConstructLocalPortVectors builds _Count inner vectors after the header is zeroed.
	/// </summary>
	internal unsafe static LocalPortVectorList* InitLocalPortVectorList(LocalPortVectorList* __this, uint _Count)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		ConstructLocalPortVectors(__this, _Count);
		return __this;
	}

	/// <summary>
	/// Builds _Count copies of the local-port vector *_Val via ConstructLocalPortVectorCopies.
	/// </summary>
	internal unsafe static LocalPortVectorList* InitLocalPortVectorList(LocalPortVectorList* __this, uint _Count, Element* _Val)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		ConstructLocalPortVectorCopies(__this, _Count, _Val);
		return __this;
	}

	internal unsafe static LocalPortVectorList* InitLocalPortVectorList(LocalPortVectorList* __this, uint _Count, Element* _Val, Allocator* _Al)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		ConstructLocalPortVectorCopies(__this, _Count, _Val);
		return __this;
	}

	/// <summary>
	/// Zeroes the header, then MoveFrom takes over _Right's contents.
	/// </summary>
	internal unsafe static LocalPortVectorList* InitLocalPortVectorListFrom(LocalPortVectorList* __this, LocalPortVectorList* _Right)
	{
		*(int*)__this = 0;
		*(int*)((nint)__this + 4) = 0;
		*(int*)((nint)__this + 8) = 0;
		MoveFrom(__this, _Right);
		return __this;
	}
}
