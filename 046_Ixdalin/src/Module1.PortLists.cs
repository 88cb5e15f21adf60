/*
 * Provides the low-level storage helpers behind two growable arrays of port records: remote ports
 * of 240 bytes and local ports of 80 bytes. Each array is three 32-bit pointer words at offsets 0,
 * 4 and 8: the first element, one past the last used element, and the end of reserved storage.
 * NativeRemotePortList and NativeLocalPortList hold that triple 4 bytes into themselves. Counts
 * and positions come from pointer differences divided by the record size, and iterators are a
 * single pointer word stepped by that size. Appends grow storage when the used end reaches the
 * reserved end, construct the record in place, then advance the used end by one record.
 */
using System;

#nullable disable
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;


    internal partial class Module1
    {
    /// <summary>
    /// Hands all arguments to clf, which writes into result, and returns that same result pointer
    /// so callers can chain on it.
    /// </summary>
    internal static unsafe std.mv* InsertCopies(std.my* container, std.mv* result, std.mt _Where, uint _Count, OmneoNeighborDiscoveryRemotePort* _Val)
    {
    clf(container, result, _Where, _Count, _Val);
    return result;
}
    /// <summary>
    /// Exchanges the contents of two remote-port containers word by word. Nothing happens when both
    /// pointers name the same container.
    /// </summary>
    internal static unsafe void SwapContainers(std.my* container, std.my* _Right)
    {
    if ((nint)container != (nint)_Right)
    {
    // The container-base bookkeeping is exchanged first, then the first, last and end words are
    // swapped one pair at a time. Each swap uses a saved temporary so neither side's value is
    // lost.
    TransferContainerBase((std._Container_base0*)container, (std._Container_base0*)_Right);
    int savedEnd, savedLast;
    int savedFirst = *(int*)container;
    *(int*)container = *(int*)_Right;
    *(int*)_Right = savedFirst;
    savedLast = *(int*)((nint)container + 4);
    *(int*)((nint)container + 4) = *(int*)((nint)_Right + 4);
    *(int*)((nint)_Right + 4) = savedLast;
    savedEnd = *(int*)((nint)container + 8);
    *(int*)((nint)container + 8) = *(int*)((nint)_Right + 8);
    *(int*)((nint)_Right + 8) = savedEnd;
}
}
    /// <summary>
    /// Picks a new capacity, counted in 240-byte records, for growing to at least _Count. It starts
    /// from the current reserved capacity and adds half of it. Example: reserved 10, half 5, grown
    /// 15; _Count 12 gives 15 and _Count 20 gives 20. An empty buffer gives grown 0, so _Count is
    /// chosen.
    /// </summary>
    internal static unsafe uint ComputeGrowth(std.my* container, uint _Count)
    {
    uint result, grown;
    // Capacity is the reserved span from first to end of storage, not the used span from first to
    // last.
    uint capacity = (uint)((*(int*)((nint)container + 8) - *(int*)container) / 240);
    uint half = capacity >> 1;
    // 17895697 is the largest count whose size in bytes (count × 240) fits in 32 bits. If adding
    // half would pass that limit, grown becomes 0 and the request falls back to _Count exactly.
    if (17895697u - half < capacity)
    {
    grown = 0u;
}
    else
    {
    grown = half + capacity;
}
    result = grown;
    uint chosen;
    if (grown >= _Count)
    {
    chosen = result;
}
    else
    {
    chosen = _Count;
}
    result = chosen;
    return result;
}
    /// <summary>
    /// True only when first &lt;= _Ptr &lt; last, so the address lies inside the used part of the
    /// buffer. An empty buffer (first == last) always gives false.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ContainsElement(std.my* container, OmneoNeighborDiscoveryRemotePort* _Ptr)
    {
    int inside;
    if (!((nuint)(nint)_Ptr >= (uint)(*(int*)((nint)container + 4))) && !((uint)(*(int*)container) > (nuint)(nint)_Ptr))
    {
    inside = 1;
}
    else
    {
    inside = 0;
}
    return (byte)inside != 0;
}
    /// <summary>
    /// Has no body, so any pair of pointers passes without being checked.
    /// </summary>
    internal static unsafe void ValidateRange(std.my* container, OmneoNeighborDiscoveryRemotePort* first, OmneoNeighborDiscoveryRemotePort* last)
    {

}
    internal static unsafe std.mz* GetAllocatorRef(std.mz* allocator)
    {
    return allocator;
}
    /// <summary>
    /// Zeroing all three words gives an empty buffer: no storage, and size and capacity both 0. The
    /// allocator argument is not read.
    /// </summary>
    internal static unsafe std.mx* InitEmptyBuffer(std.mx* storage, std.mz* allocator)
    {
    *(int*)storage = 0;
    *(int*)((nint)storage + 4) = 0;
    *(int*)((nint)storage + 8) = 0;
    return storage;
}
    internal static unsafe void AttachAllocator(std.mx* storage, std.nc* allocator)
    {

}
    internal static unsafe void CopyBufferHook(std.mx* storage, std.mx* other)
    {

}
    internal static unsafe std.nc* GetAllocatorCopy(std.mx* storage, std.nc* result)
    {
    return result;
}
    /// <summary>
    /// Same empty-state reset as InitEmptyBuffer, with no allocator argument.
    /// </summary>
    internal static unsafe std.mw* ResetBuffer(std.mw* storage)
    {
    *(int*)storage = 0;
    *(int*)((nint)storage + 4) = 0;
    *(int*)((nint)storage + 8) = 0;
    return storage;
}
    /// <summary>
    /// Divides the used span of the embedded array by 240. The result is cast to ushort, so a count
    /// above 65535 wraps; for example, 65536 records reads as 0.
    /// </summary>
    internal static unsafe ushort RemoteCount(NativeRemotePortList* list)
    {
    return (ushort)((*(int*)((nint)list + 4 + 4) - *(int*)((nint)list + 4)) / 240);
}
    /// <summary>
    /// Plain address arithmetic with no bounds check. Position must be below RemoteCount for the
    /// result to point at a live record; position 2 yields first + 480 bytes.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* GetRemoteAt(NativeRemotePortList* list, ushort position)
    {
    return (OmneoNeighborDiscoveryRemotePort*)(position * 240 + *(int*)((nint)list + 4));
}
    /// <summary>
    /// Computes exactly the same address as GetRemoteAt.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* GetRemoteItem(NativeRemotePortList* list, ushort position)
    {
    return (OmneoNeighborDiscoveryRemotePort*)(position * 240 + *(int*)((nint)list + 4));
}
    /// <summary>
    /// Passes the current count to clv as its position argument, computed the same way as
    /// RemoteCount and truncated to ushort in the same way.
    /// </summary>
    internal static unsafe void PushBackRemote(NativeRemotePortList* list, OmneoNeighborDiscoveryRemotePort* element)
    {
    clv(list, (ushort)((*(int*)((nint)list + 4 + 4) - *(int*)((nint)list + 4)) / 240), element);
}
    internal static unsafe void ClearRemoteStorage(NativeRemotePortList* list)
    {
    ckv((std.my*)((nint)list + 4));
}
    /// <summary>
    /// Skips hew when a list is assigned to itself, so the operation never has the same array as
    /// both source and destination. Returns list for chaining.
    /// </summary>
    internal static unsafe NativeRemotePortList* AssignRemoteList(NativeRemotePortList* list, NativeRemotePortList* source)
    {
    if ((nint)list != (nint)source)
    {
    hew((std.my*)((nint)list + 4), (std.my*)((nint)source + 4));
}
    return list;
}
    /// <summary>
    /// Compares the two embedded arrays through cqt; RemoteListNotEquals returns the negation of
    /// the same call.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool RemoteListEquals(NativeRemotePortList* list, NativeRemotePortList* rhs)
    {
    return cqt((std.my*)((nint)list + 4), (std.my*)((nint)rhs + 4));
}
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool RemoteListNotEquals(NativeRemotePortList* list, NativeRemotePortList* rhs)
    {
    return (byte)(!cqt((std.my*)((nint)list + 4), (std.my*)((nint)rhs + 4)) ? 1 : 0) != 0;
}
    internal static unsafe std.dk* GetAllocatorHandle(std.dk* allocator, std.dk* result)
    {
    return result;
}
    [SpecialName]
    internal static unsafe std.mz* AdoptAllocator(std.mz* allocator, std.mz* other)
    {
    return allocator;
}
    internal static unsafe std.nc* PassAllocatorThrough(std.nc* allocator, std.nc* result)
    {
    return result;
}
    internal static unsafe std.nc* GetAllocatorSelf(std.nc* allocator)
    {
    return allocator;
}
    /// <summary>
    /// A zero count returns null without calling new. A count above the 240-byte overflow limit, or
    /// a failed new, calls gjb and then returns null, so callers must handle a null result.
    /// Example: 3 records requests 720 bytes.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* AllocateRemotePorts(std.nc* allocator, uint _Count)
    {
    void* block = null;
    if (_Count != 0u)
    {
    if (17895697u < _Count)
    {
    gjb();
    return null;
}
    block = @new(_Count * 240u);
    if (block == null)
    {
    gjb();
    return null;
}
}
    return (OmneoNeighborDiscoveryRemotePort*)block;
}
    /// <summary>
    /// The count is ignored; the block is released with a single delete of the pointer.
    /// </summary>
    internal static unsafe void FreeRemotePorts(std.nc* allocator, OmneoNeighborDiscoveryRemotePort* _Ptr, uint _Count)
    {
    delete((void*)_Ptr);
}
    /// <summary>
    /// Constructs one record in place at _Ptr using the one-argument ConstructRemotePort. If that
    /// call throws, constructed stays false and the finally block passes the slot to the
    /// two-argument delete before the exception continues. A null _Ptr skips construction.
    /// </summary>
    internal static unsafe void ConstructRemotePort(std.nc* allocator, OmneoNeighborDiscoveryRemotePort* _Ptr)
    {
    OmneoNeighborDiscoveryRemotePort* target = _Ptr;
    bool constructed = false;
    try
    {
    if (_Ptr != null)
    {
    ConstructRemotePort(_Ptr);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)target, (void*)_Ptr);
    }
}
}
    /// <summary>
    /// The same count limit that AllocateRemotePorts enforces.
    /// </summary>
    internal static unsafe uint MaxRemoteCount(std.nc* allocator)
    {
    return 17895697u;
}
    /// <summary>
    /// The local list keeps its array 4 bytes in, like the remote list, but divides by the 80-byte
    /// record size. The result is truncated to ushort.
    /// </summary>
    internal static unsafe ushort LocalCount(NativeLocalPortList* list)
    {
    return (ushort)((*(int*)((nint)list + 4 + 4) - *(int*)((nint)list + 4)) / 80);
}
    internal static unsafe OmneoNeighborDiscoveryLocalPort* GetLocalAt(NativeLocalPortList* list, ushort position)
    {
    return (OmneoNeighborDiscoveryLocalPort*)(position * 80 + *(int*)((nint)list + 4));
}
    /// <summary>
    /// Zeroes first, last and end, so the local buffer starts empty.
    /// </summary>
    internal static unsafe std.nf* InitLocalBuffer(std.nf* container)
    {
    *(int*)container = 0;
    *(int*)((nint)container + 4) = 0;
    *(int*)((nint)container + 8) = 0;
    return container;
}
    internal static unsafe void DestroyLocalBuffer(std.nf* container)
    {
    cof(container);
}
    /// <summary>
    /// Begin and end iterators are just copies of the first word and the last-used word.
    /// </summary>
    internal static unsafe std.ng* GetLocalBeginIter(std.nf* container, std.ng* result)
    {
    *(int*)result = *(int*)container;
    return result;
}
    internal static unsafe std.ng* GetLocalEndIter(std.nf* container, std.ng* result)
    {
    *(int*)result = *(int*)((nint)container + 4);
    return result;
}
    internal static unsafe uint LocalBufferSize(std.nf* container)
    {
    return (uint)((*(int*)((nint)container + 4) - *(int*)container) / 80);
}
    /// <summary>
    /// Appends a copy of *_Val to the end of the local buffer. First it checks whether _Val points
    /// inside the buffer's own used range. When it does, the element's index is saved so the source
    /// address can be rebuilt from the first pointer after coe has run.
    /// </summary>
    internal static unsafe void InsertLocal(std.nf* container, OmneoNeighborDiscoveryLocalPort* _Val)
    {
    OmneoNeighborDiscoveryLocalPort* slot, aliasedSlot;
    uint last = (uint)(*(int*)((nint)container + 4));
    int inside;
    if (!((nuint)(nint)_Val >= last) && !((uint)(*(int*)container) > (nuint)(nint)_Val))
    {
    inside = 1;
}
    else
    {
    inside = 0;
}
    OmneoNeighborDiscoveryLocalPort* slotCopy;
    if ((byte)inside != 0)
    {
    // Example: with first at 1000 and _Val at 1160, index is 2, and the source is later rebuilt as
    // first + 160.
    nint index = ((nint)_Val - *(int*)container) / 80;
    // Storage is full when last equals end, and only then is coe asked for room for one more
    // record.
    if ((int)last == *(int*)((nint)container + 8))
    {
    coe(container, 1u);
}
    OmneoNeighborDiscoveryLocalPort* aliasedCopy;
    // This is read after coe, so it uses the buffer's current first word rather than the address
    // captured earlier.
    OmneoNeighborDiscoveryLocalPort* source = (OmneoNeighborDiscoveryLocalPort*)(index * 80 + *(int*)container);
    aliasedSlot = (OmneoNeighborDiscoveryLocalPort*)(*(int*)((nint)container + 4));
    aliasedCopy = aliasedSlot;
    bool aliasedConstructed = false;
    try
    {
    if (aliasedSlot != null)
    {
    // If this copy throws, the used end is not advanced, so the size stays unchanged.
    ConstructLocalPort(aliasedSlot, source);
}
    aliasedConstructed = true;
}
    finally
    {
    if (!aliasedConstructed) {
    	delete((void*)aliasedCopy, (void*)aliasedSlot);
    }
}
    *(int*)((nint)container + 4) = *(int*)((nint)container + 4) + 80;
}
    else
    {
    // Here _Val lies outside the buffer, so its address is used directly as the copy source.
    if ((int)last == *(int*)((nint)container + 8))
    {
    coe(container, 1u);
}
    slot = (OmneoNeighborDiscoveryLocalPort*)(*(int*)((nint)container + 4));
    slotCopy = slot;
    bool constructed = false;
    try
    {
    if (slot != null)
    {
    ConstructLocalPort(slot, _Val);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)slotCopy, (void*)slot);
    }
}
    *(int*)((nint)container + 4) = *(int*)((nint)container + 4) + 80;
}
}
    /// <summary>
    /// A remote iterator is one 32-bit word holding the element address. The container argument is
    /// not stored.
    /// </summary>
    internal static unsafe std.mt* InitRemoteIterator(std.mt* iterator, OmneoNeighborDiscoveryRemotePort* _Parg, std._Container_base0* _Pvector)
    {
    *(int*)iterator = (int)_Parg;
    return iterator;
}
    internal static unsafe OmneoNeighborDiscoveryRemotePort* GetRemoteIterTarget(std.mt* iterator)
    {
    return (OmneoNeighborDiscoveryRemotePort*)(*(int*)iterator);
}
    /// <summary>
    /// Stepping forward adds one record, 240 bytes, to the stored address.
    /// </summary>
    internal static unsafe std.mt* AdvanceRemoteIter(std.mt* iterator)
    {
    *(int*)iterator = *(int*)iterator + 240;
    return iterator;
}
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool RemoteIterEquals(std.mt* iterator, std.mt* _Right)
    {
    return (byte)(*(int*)iterator == *(int*)_Right ? 1 : 0) != 0;
}
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool RemoteIterNotEquals(std.mt* iterator, std.mt* _Right)
    {
    // The result is the inverse of RemoteIterEquals, since both compare only the stored address
    // word.
    return (byte)((byte)(*(int*)iterator == *(int*)_Right ? 1 : 0) == 0 ? 1 : 0) != 0;
}
    /// <summary>
    /// Cursors of type mv use the same one-word layout as the mt iterators.
    /// </summary>
    internal static unsafe std.mv* InitRemoteCursor(std.mv* iterator, OmneoNeighborDiscoveryRemotePort* _Parg, std._Container_base0* _Pvector)
    {
    *(int*)iterator = (int)_Parg;
    return iterator;
}
    internal static unsafe OmneoNeighborDiscoveryRemotePort* GetRemoteCursorTarget(std.mv* iterator)
    {
    return (OmneoNeighborDiscoveryRemotePort*)(*(int*)iterator);
}
    internal static unsafe OmneoNeighborDiscoveryLocalPort* GetLocalIterTarget(std.ng* iterator)
    {
    return (OmneoNeighborDiscoveryLocalPort*)(*(int*)iterator);
}
    /// <summary>
    /// Local iterators step by 80 bytes per record.
    /// </summary>
    internal static unsafe std.ng* AdvanceLocalIter(std.ng* iterator)
    {
    *(int*)iterator = *(int*)iterator + 80;
    return iterator;
}
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool LocalIterNotEquals(std.ng* iterator, std.ng* _Right)
    {
    return (byte)((byte)(*(int*)iterator == *(int*)_Right ? 1 : 0) == 0 ? 1 : 0) != 0;
}
    internal static unsafe std.dk* AttachRangeAllocator(std.dk* allocator, std.di* _Right)
    {
    return allocator;
}
    internal static unsafe std.di* GetRangeAllocator(std.di* allocator, std.di* _Al)
    {
    return allocator;
}
    /// <summary>
    /// The count is not used; the whole block goes to delete.
    /// </summary>
    internal static unsafe void FreeRemoteAllocation(std.mz* allocator, OmneoNeighborDiscoveryRemotePort* _Ptr, uint count)
    {
    delete((void*)_Ptr);
}
    /// <summary>
    /// Same checks as AllocateRemotePorts: zero gives null, and an over-limit count or a failed new
    /// calls gjb and returns null.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* AllocateRemoteBlock(std.mz* allocator, uint _Count)
    {
    void* block = null;
    if (_Count != 0u)
    {
    if (17895697u < _Count)
    {
    gjb();
    return null;
}
    block = @new(_Count * 240u);
    if (block == null)
    {
    gjb();
    return null;
}
}
    return (OmneoNeighborDiscoveryRemotePort*)block;
}
    internal static unsafe std.nc* GetAllocatorFromRange(std.nc* allocator, std.mz* _Right)
    {
    return allocator;
}
    internal static unsafe uint MaxAllocatorCount(std.mz* _Al)
    {
    return 17895697u;
}
    internal static unsafe std.mz* RebindAllocator(std.mz* allocator, std.mz* _Al)
    {
    return allocator;
}
    /// <summary>
    /// _Pos × 80 is computed unsigned and then cast to int before being added to first. There is no
    /// bounds check.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryLocalPort* GetLocalAtIndex(std.nf* container, uint _Pos)
    {
    return (OmneoNeighborDiscoveryLocalPort*)((int)(_Pos * 80u) + *(int*)container);
}
    /// <summary>
    /// Same half-open test as ContainsElement, applied to the local buffer: first &lt;= _Ptr &lt;
    /// last.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsLocalInRange(std.nf* container, OmneoNeighborDiscoveryLocalPort* _Ptr)
    {
    int inside;
    if (!((nuint)(nint)_Ptr >= (uint)(*(int*)((nint)container + 4))) && !((uint)(*(int*)container) > (nuint)(nint)_Ptr))
    {
    inside = 1;
}
    else
    {
    inside = 0;
}
    return (byte)inside != 0;
}
    internal static unsafe void ValidateLocalRange(std.nf* container, OmneoNeighborDiscoveryLocalPort* first, OmneoNeighborDiscoveryLocalPort* last)
    {

}
    internal static unsafe std.nk* GetLocalAllocator(std.nk* allocator)
    {
    return allocator;
}
    internal static unsafe std.nl* InitLocalAllocatorState(std.nl* storage, std.nk* allocator)
    {
    *(int*)storage = 0;
    *(int*)((nint)storage + 4) = 0;
    *(int*)((nint)storage + 8) = 0;
    return storage;
}
    internal static unsafe std.nm* GetLocalAllocatorCopy(std.nl* storage, std.nm* result)
    {
    return result;
}
    /// <summary>
    /// A positive _Off moves back: _Off 2 subtracts 480 bytes, and a negative _Off moves forward.
    /// </summary>
    internal static unsafe std.mt* RetreatRemoteIter(std.mt* iterator, int _Off)
    {
    *(int*)iterator = *(int*)iterator + _Off * -240;
    return iterator;
}
    internal static unsafe void CheckRemoteIterPair(std.mt* iterator, std.mt* other)
    {

}
    internal static unsafe std.mv* AdvanceRemoteCursor(std.mv* iterator, int _Off)
    {
    *(int*)iterator = *(int*)iterator + _Off * 240;
    return iterator;
}
    internal static unsafe std.mv* RetreatRemoteCursor(std.mv* iterator, int _Off)
    {
    *(int*)iterator = *(int*)iterator + _Off * -240;
    return iterator;
}
    internal static unsafe std.ng* InitLocalIterator(std.ng* iterator, OmneoNeighborDiscoveryLocalPort* _Parg, std._Container_base0* _Pvector)
    {
    *(int*)iterator = (int)_Parg;
    return iterator;
}
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool LocalIterEquals(std.ng* iterator, std.ng* _Right)
    {
    return (byte)(*(int*)iterator == *(int*)_Right ? 1 : 0) != 0;
}
    internal static unsafe std.di* GetRangeAllocatorCopy(std.di* allocator, std.di* result)
    {
    return result;
}
    internal static unsafe std.mz* CopyAllocatorRef(std.mz* allocator, std.mz* result)
    {
    return result;
}
    internal static unsafe uint MaxAllocatorSize(std.mz* allocator)
    {
    return 17895697u;
}
    /// <summary>
    /// Subtracts the used end from the reserved end, so this counts the unused slots. Example: last
    /// 1160 and end 1400 give 3.
    /// </summary>
    internal static unsafe uint LocalCapacity(std.nf* container)
    {
    return (uint)((*(int*)((nint)container + 8) - *(int*)((nint)container + 4)) / 80);
}
    /// <summary>
    /// Returns the element-count limit for 80-byte records: 53687091 × 80 still fits in 32 bits.
    /// </summary>
    internal static unsafe uint MaxLocalBytes(std.nf* container)
    {
    return 53687091u;
}
    /// <summary>
    /// The 80-byte counterpart of ComputeGrowth. Reserved 4 gives 4 + 2 = 6, and requests above
    /// that take _Count as is.
    /// </summary>
    internal static unsafe uint GrowLocalCapacity(std.nf* container, uint _Count)
    {
    uint result, grown;
    uint capacity = (uint)((*(int*)((nint)container + 8) - *(int*)container) / 80);
    uint half = capacity >> 1;
    if (53687091u - half < capacity)
    {
    grown = 0u;
}
    else
    {
    grown = half + capacity;
}
    result = grown;
    uint chosen;
    if (grown >= _Count)
    {
    chosen = result;
}
    else
    {
    chosen = _Count;
}
    result = chosen;
    return result;
}
    internal static unsafe std.nm* GetLocalAllocatorSelf(std.nm* allocator)
    {
    return allocator;
}
    internal static unsafe void FreeLocalBlock(std.nm* allocator, OmneoNeighborDiscoveryLocalPort* _Ptr, uint _Count)
    {
    delete((void*)_Ptr);
}
    internal static unsafe std.nr* InitLocalRange(std.nr* storage)
    {
    *(int*)storage = 0;
    *(int*)((nint)storage + 4) = 0;
    *(int*)((nint)storage + 8) = 0;
    return storage;
}
    /// <summary>
    /// Moves forward by _Off whole records; a negative _Off moves back.
    /// </summary>
    internal static unsafe std.mt* OffsetRemoteIter(std.mt* iterator, int _Off)
    {
    *(int*)iterator = *(int*)iterator + _Off * 240;
    return iterator;
}
    internal static unsafe void CheckLocalIterPair(std.ng* iterator, std.ng* other)
    {

}
    /// <summary>
    /// Unlike LocalCapacity, this measures from first to the end of storage, which is the full
    /// reserved capacity in records.
    /// </summary>
    internal static unsafe uint LocalSizeCount(std.nf* container)
    {
    return (uint)((*(int*)((nint)container + 8) - *(int*)container) / 80);
}
    internal static unsafe void FreeLocalAllocation(std.nk* allocator, OmneoNeighborDiscoveryLocalPort* _Ptr, uint count)
    {
    delete((void*)_Ptr);
}
    /// <summary>
    /// A zero count gives null; a count past 53687091 or a failed new calls gjb and returns null.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryLocalPort* AllocateLocalBlock(std.nm* allocator, uint _Count)
    {
    void* block = null;
    if (_Count != 0u)
    {
    if (53687091u < _Count)
    {
    gjb();
    return null;
}
    block = @new(_Count * 80u);
    if (block == null)
    {
    gjb();
    return null;
}
}
    return (OmneoNeighborDiscoveryLocalPort*)block;
}
    internal static unsafe uint MaxLocalAllocatorCount(std.nm* allocator)
    {
    return 53687091u;
}
    /// <summary>
    /// Follows the same rules as AllocateLocalBlock, but is reached through an nk allocator.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryLocalPort* AllocateLocalArray(std.nk* allocator, uint _Count)
    {
    void* block = null;
    if (_Count != 0u)
    {
    if (53687091u < _Count)
    {
    gjb();
    return null;
}
    block = @new(_Count * 80u);
    if (block == null)
    {
    gjb();
    return null;
}
}
    return (OmneoNeighborDiscoveryLocalPort*)block;
}
    internal static unsafe uint MaxLocalArrayCount(std.nk* _Al)
    {
    return 53687091u;
}
    internal static unsafe uint MaxLocalArrayLength(std.nk* allocator)
    {
    return 53687091u;
}
    internal static unsafe OmneoNeighborDiscoveryRemotePort* IdentityRemote(OmneoNeighborDiscoveryRemotePort* _Val)
    {
    return _Val;
}
    internal static unsafe std.my* IdentityContainer(std.my* _Arg)
    {
    return _Arg;
}
    /// <summary>
    /// Reports that any two nc allocators are unequal, whatever they are.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool AllocatorNeverEquals(std.nc* _Left, std.nc* _Right)
    {
    return false;
}
    internal static unsafe OmneoNeighborDiscoveryRemotePort* IdentityRemoteValue(OmneoNeighborDiscoveryRemotePort* _Val)
    {
    return _Val;
}
    internal static unsafe OmneoNeighborDiscoveryRemotePort* IdentityRemoteArg(OmneoNeighborDiscoveryRemotePort* _Arg)
    {
    return _Arg;
}
    /// <summary>
    /// Copy-constructs *_V0 into _Ptr. If construction throws, the two-argument delete releases the
    /// slot before the exception continues.
    /// </summary>
    internal static unsafe void ConstructRemotePortWithValue(std.nc* allocator, OmneoNeighborDiscoveryRemotePort* _Ptr, OmneoNeighborDiscoveryRemotePort* _V0)
    {
    OmneoNeighborDiscoveryRemotePort* target = _Ptr;
    bool constructed = false;
    try
    {
    if (_Ptr != null)
    {
    ConstructRemotePort(_Ptr, _V0);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)target, (void*)_Ptr);
    }
}
}
    internal static unsafe OmneoNeighborDiscoveryRemotePort* IdentityRemoteRef(OmneoNeighborDiscoveryRemotePort* _Arg)
    {
    return _Arg;
}
    /// <summary>
    /// Applies gpl to each pair, from the front to the back. It returns the destination one past
    /// the last written record; an empty range returns _Dest unchanged.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* CopyRemoteRange(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Dest)
    {
    OmneoNeighborDiscoveryRemotePort* current;
    OmneoNeighborDiscoveryRemotePort* destination = _Dest;
    current = _First;
    if ((nint)_First != (nint)_Last)
    {
    do
    {
    gpl(destination, current);
    destination = (OmneoNeighborDiscoveryRemotePort*)((nint)destination + 240);
    current = (OmneoNeighborDiscoveryRemotePort*)((nint)current + 240);
}
    while ((nint)current != (nint)_Last);
}
    return destination;
}
    /// <summary>
    /// Forwards to csc with a default non-scalar tag and a zero flag argument.
    /// </summary>
    internal static unsafe void DestroyRemoteRange(OmneoNeighborDiscoveryRemotePort* _First, uint _Count, std.nc* _Al)
    {
    std._Nonscalar_ptr_iterator_tag tag = default(std._Nonscalar_ptr_iterator_tag);
    csc(_First, _Count, _Al, 0, tag);
}
    internal static unsafe void ConstructRemoteCopy(std.nc* allocator, OmneoNeighborDiscoveryRemotePort* _Ptr, OmneoNeighborDiscoveryRemotePort* _V0)
    {
    OmneoNeighborDiscoveryRemotePort* target = _Ptr;
    bool constructed = false;
    try
    {
    if (_Ptr != null)
    {
    ConstructRemotePort(_Ptr, _V0);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)target, (void*)_Ptr);
    }
}
}
    internal static unsafe void ConstructRemoteMove(std.nc* allocator, OmneoNeighborDiscoveryRemotePort* _Ptr, OmneoNeighborDiscoveryRemotePort* _V0)
    {
    OmneoNeighborDiscoveryRemotePort* target = _Ptr;
    bool constructed = false;
    try
    {
    if (_Ptr != null)
    {
    ConstructRemotePort(_Ptr, _V0);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)target, (void*)_Ptr);
    }
}
}
    /// <summary>
    /// Identical in behaviour to CopyRemoteRange.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* CopyRemoteRangeAlt(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Dest)
    {
    OmneoNeighborDiscoveryRemotePort* current;
    OmneoNeighborDiscoveryRemotePort* destination = _Dest;
    current = _First;
    if ((nint)_First != (nint)_Last)
    {
    do
    {
    gpl(destination, current);
    destination = (OmneoNeighborDiscoveryRemotePort*)((nint)destination + 240);
    current = (OmneoNeighborDiscoveryRemotePort*)((nint)current + 240);
}
    while ((nint)current != (nint)_Last);
}
    return destination;
}
    /// <summary>
    /// The opposite answer to AllocatorNeverEquals: any two nc allocators compare equal.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool AllocatorAlwaysEquals(std.nc* _Left, std.nc* _Right)
    {
    return true;
}
    /// <summary>
    /// Swaps only the stored 32-bit pointer values, not the records they point to.
    /// </summary>
    internal static unsafe void SwapRemotePointers(OmneoNeighborDiscoveryRemotePort** _Left, OmneoNeighborDiscoveryRemotePort** _Right)
    {
    int saved = *(int*)_Left;
    *(int*)_Left = *(int*)_Right;
    *(int*)_Right = saved;
}
    internal static unsafe std.my* IdentityContainerRef(std.my* _Arg)
    {
    return _Arg;
}
    /// <summary>
    /// Applies gpl to every slot in [_First, _Last) with the same source _Val. An empty range does
    /// nothing.
    /// </summary>
    internal static unsafe void FillRemoteRange(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Val)
    {
    OmneoNeighborDiscoveryRemotePort* current = _First;
    if ((nint)_First != (nint)_Last)
    {
    do
    {
    gpl(current, _Val);
    current = (OmneoNeighborDiscoveryRemotePort*)((nint)current + 240);
}
    while ((nint)current != (nint)_Last);
}
}
    /// <summary>
    /// Walks down from _Last and _Dest, so _Dest marks the end of the destination. It returns the
    /// lowest destination written. Working from the end lets a destination that overlaps the upper
    /// part of the source be filled without overwriting records not yet read.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* CopyRemoteRangeBackwards(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Dest)
    {
    OmneoNeighborDiscoveryRemotePort* current;
    OmneoNeighborDiscoveryRemotePort* destination = _Dest;
    current = _Last;
    if ((nint)_First != (nint)_Last)
    {
    do
    {
    current = (OmneoNeighborDiscoveryRemotePort*)((nint)current - 240);
    destination = (OmneoNeighborDiscoveryRemotePort*)((nint)destination - 240);
    gpl(destination, current);
}
    while ((nint)current != (nint)_First);
}
    return destination;
}
    /// <summary>
    /// Forwards to csn with a default non-scalar tag and a zero flag argument.
    /// </summary>
    internal static unsafe void FillRemoteCount(OmneoNeighborDiscoveryRemotePort* _First, uint _Count, OmneoNeighborDiscoveryRemotePort* _Pval, std.nc* _Al)
    {
    std._Nonscalar_ptr_iterator_tag tag = default(std._Nonscalar_ptr_iterator_tag);
    csn(_First, _Count, _Pval, _Al, 0, tag);
}
    /// <summary>
    /// The unsigned offset can only move the cursor forward, by _Off × 240 bytes.
    /// </summary>
    internal static unsafe void AdvanceRemoteCursorUnsigned(std.mv* _Where, ushort _Off)
    {
    *(int*)_Where = *(int*)_Where + _Off * 240;
}
    /// <summary>
    /// Calls the one-argument ConstructRemotePort on the slot, with the same guard as
    /// ConstructRemotePort(allocator, _Ptr): a throw triggers the two-argument delete.
    /// </summary>
    internal static unsafe void DestroyRemoteSingle(std.mz* _Al, OmneoNeighborDiscoveryRemotePort* _Ptr)
    {
    OmneoNeighborDiscoveryRemotePort* target = _Ptr;
    bool constructed = false;
    try
    {
    if (_Ptr != null)
    {
    ConstructRemotePort(_Ptr);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)target, (void*)_Ptr);
    }
}
}
    internal static unsafe OmneoNeighborDiscoveryLocalPort* IdentityLocal(OmneoNeighborDiscoveryLocalPort* _Val)
    {
    return _Val;
}
    /// <summary>
    /// Copy-constructs a local record at _Ptr. If that throws, the two-argument delete releases the
    /// slot before the exception continues.
    /// </summary>
    internal static unsafe void ConstructLocalPort(std.nm* allocator, OmneoNeighborDiscoveryLocalPort* _Ptr, OmneoNeighborDiscoveryLocalPort* _V0)
    {
    OmneoNeighborDiscoveryLocalPort* target = _Ptr;
    bool constructed = false;
    try
    {
    if (_Ptr != null)
    {
    ConstructLocalPort(_Ptr, _V0);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)target, (void*)_Ptr);
    }
}
}
    internal static unsafe void ConstructLocalPortCopy(std.nm* allocator, OmneoNeighborDiscoveryLocalPort* _Ptr, OmneoNeighborDiscoveryLocalPort* _V0)
    {
    OmneoNeighborDiscoveryLocalPort* target = _Ptr;
    bool constructed = false;
    try
    {
    if (_Ptr != null)
    {
    ConstructLocalPort(_Ptr, _V0);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)target, (void*)_Ptr);
    }
}
}
    /// <summary>
    /// The second argument is not read; the allocation rules match AllocateRemotePorts.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* AllocateRemoteUnused(uint _Count, OmneoNeighborDiscoveryRemotePort* typeHint)
    {
    void* block = null;
    if (_Count != 0u)
    {
    if (17895697u < _Count)
    {
    gjb();
    return null;
}
    block = @new(_Count * 240u);
    if (block == null)
    {
    gjb();
    return null;
}
}
    return (OmneoNeighborDiscoveryRemotePort*)block;
}
    /// <summary>
    /// The second argument is not read; the allocation rules match AllocateLocalArray.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryLocalPort* AllocateLocalUnused(uint _Count, OmneoNeighborDiscoveryLocalPort* typeHint)
    {
    void* block = null;
    if (_Count != 0u)
    {
    if (53687091u < _Count)
    {
    gjb();
    return null;
}
    block = @new(_Count * 80u);
    if (block == null)
    {
    gjb();
    return null;
}
}
    return (OmneoNeighborDiscoveryLocalPort*)block;
}
    /// <summary>
    /// Same body as DestroyRemoteSingle.
    /// </summary>
    internal static unsafe void DestroyRemoteElement(std.mz* allocator, OmneoNeighborDiscoveryRemotePort* _Ptr)
    {
    OmneoNeighborDiscoveryRemotePort* target = _Ptr;
    bool constructed = false;
    try
    {
    if (_Ptr != null)
    {
    ConstructRemotePort(_Ptr);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)target, (void*)_Ptr);
    }
}
}
    /// <summary>
    /// Forwards to ctf with a default non-scalar tag. The return value is whatever ctf reports.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* CopyRemoteIterRange(std.mt _First, std.mt _Last, OmneoNeighborDiscoveryRemotePort* _Dest, std.nc* _Al)
    {
    std._Nonscalar_ptr_iterator_tag tag = default(std._Nonscalar_ptr_iterator_tag);
    return ctf(_First, _Last, _Dest, _Al, tag);
}
    internal static unsafe void ConstructRemoteViaAllocator(std.mz* _Al, OmneoNeighborDiscoveryRemotePort* _Ptr, OmneoNeighborDiscoveryRemotePort* _V0)
    {
    OmneoNeighborDiscoveryRemotePort* target = _Ptr;
    bool constructed = false;
    try
    {
    if (_Ptr != null)
    {
    ConstructRemotePort(_Ptr, _V0);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)target, (void*)_Ptr);
    }
}
}
    /// <summary>
    /// Appends a copy of *_V0 to a remote array. When last equals end, cld first requests room for
    /// one record. The used end advances by 240 bytes only after construction completes, so a
    /// throwing copy leaves the size unchanged.
    /// </summary>
    internal static unsafe void PushBackRemoteWithCopy(std.my* container, OmneoNeighborDiscoveryRemotePort* _V0)
    {
    if (*(int*)((nint)container + 4) == *(int*)((nint)container + 8))
    {
    cld(container, 1u);
}
    OmneoNeighborDiscoveryRemotePort* slot = (OmneoNeighborDiscoveryRemotePort*)(*(int*)((nint)container + 4));
    OmneoNeighborDiscoveryRemotePort* slotCopy = slot;
    bool constructed = false;
    try
    {
    if (slot != null)
    {
    ConstructRemotePort(slot, _V0);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)slotCopy, (void*)slot);
    }
}
    *(int*)((nint)container + 4) = *(int*)((nint)container + 4) + 240;
}
    internal static unsafe std.random_access_iterator_tag* IdentityRandomAccessTag(std.random_access_iterator_tag* tag, std.mv* iterator)
    {
    return tag;
}
    /// <summary>
    /// Forwards the three bounds to ctk; the tag is dropped and zeros fill the last two arguments.
    /// </summary>
    internal static unsafe void RotateRemoteRange(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Mid, OmneoNeighborDiscoveryRemotePort* _Last, std.random_access_iterator_tag tag)
    {
    ctk(_First, _Mid, _Last, 0, 0);
}
    /// <summary>
    /// The signed form of AdvanceRemoteCursorUnsigned; a negative _Off moves back.
    /// </summary>
    internal static unsafe void AdvanceRemoteCursorInt(std.mv* _Where, int _Off)
    {
    *(int*)_Where = *(int*)_Where + _Off * 240;
}
    internal static unsafe std._Nonscalar_ptr_iterator_tag MakeNonscalarTag(OmneoNeighborDiscoveryRemotePort* first, OmneoNeighborDiscoveryRemotePort* last)
    {
    return default(std._Nonscalar_ptr_iterator_tag);
}
    /// <summary>
    /// Same loop as CopyRemoteRange, but it advances the parameters directly. The tag only selects
    /// this overload.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* CopyRemoteRangeTagged(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Dest, std._Nonscalar_ptr_iterator_tag tag)
    {
    if ((nint)_First != (nint)_Last)
    {
    do
    {
    gpl(_Dest, _First);
    _Dest = (OmneoNeighborDiscoveryRemotePort*)((nint)_Dest + 240);
    _First = (OmneoNeighborDiscoveryRemotePort*)((nint)_First + 240);
}
    while ((nint)_First != (nint)_Last);
}
    return _Dest;
}
    /// <summary>
    /// Forwards to ctn with a default non-scalar tag.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* CopyRemoteRangeAllocated(OmneoNeighborDiscoveryRemotePort* _First, OmneoNeighborDiscoveryRemotePort* _Last, OmneoNeighborDiscoveryRemotePort* _Dest, std.nc* _Al)
    {
    std._Nonscalar_ptr_iterator_tag tag = default(std._Nonscalar_ptr_iterator_tag);
    return ctn(_First, _Last, _Dest, _Al, tag);
}
    /// <summary>
    /// Returns null whatever element is passed.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* NullRemote(OmneoNeighborDiscoveryRemotePort* element)
    {
    return null;
}
    internal static unsafe OmneoNeighborDiscoveryRemotePort* IdentityRemoteSecond(OmneoNeighborDiscoveryRemotePort* _Arg)
    {
    return _Arg;
}
    /// <summary>
    /// Same guarded in-place copy as ConstructRemoteViaAllocator.
    /// </summary>
    internal static unsafe void ConstructRemoteViaAllocatorCopy(std.mz* _Al, OmneoNeighborDiscoveryRemotePort* _Ptr, OmneoNeighborDiscoveryRemotePort* _V0)
    {
    OmneoNeighborDiscoveryRemotePort* target = _Ptr;
    bool constructed = false;
    try
    {
    if (_Ptr != null)
    {
    ConstructRemotePort(_Ptr, _V0);
}
    constructed = true;
}
    finally
    {
    if (!constructed) {
    	delete((void*)target, (void*)_Ptr);
    }
}
}
    /// <summary>
    /// Returns its argument unchanged.
    /// </summary>
    internal static unsafe OmneoNeighborDiscoveryRemotePort* IdentityRemoteThird(OmneoNeighborDiscoveryRemotePort* _Arg)
    {
    return _Arg;
}
}
