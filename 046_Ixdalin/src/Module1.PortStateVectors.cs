/*
 * Implements a growable array of 28-byte OmneoRstpPortStateInformation elements over raw memory.
 * The array is kept as three 32-bit int words at t: the address of the first element, the address
 * one past the last stored element, and a bound address that Capacity measures against. Size,
 * capacity and spare room are byte differences of these words divided by 28. Iterators are single
 * words holding an element address and move in 28-byte steps. Append paths compare last with the
 * bound, call bzc when they are equal, run gmp on the slot at last, then advance last by 28.
 * NativeRstpPortStateList members apply the same logic to the three words at byte offset 4 of the
 * list.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

internal partial class Module1
{
    /// <summary>
    /// Every address step, size and count here multiplies or divides by this value. The element at
    /// index i sits at first + i*28, so index 3 is at first + 84.
    /// </summary>
    private const int PortStateElementSize = 28;
    /// <summary>
    /// This is the largest count whose byte size fits in a uint: 153391689 * 28 = 4,294,967,292,
    /// and one more element would pass uint.MaxValue. It serves as the maximum size and as the
    /// cutoff in allocation and growth.
    /// </summary>
    private const uint MaxPortStateCount = 153391689u;

    /// <summary>
    /// Reads the int at byte offset 24, which is the last four bytes of a 28-byte element, and
    /// reinterprets it as uint.
    /// </summary>
    internal static unsafe uint ReadFlags(OmneoRstpPortStateInformation* t)
    {
        return (uint)*(int*)((byte*)t + 24);
    }

    internal static unsafe void ClearHandle(std.lm* t)
    {
        int* fields = (int*)t;
        fields[0] = 0;
        fields[1] = 0;
        fields[2] = 0;
    }

    /// <summary>
    /// Zeroing all three words makes first, last and bound equal. Size, Capacity and IsEmpty then
    /// all report an empty array.
    /// </summary>
    internal static unsafe std.ln* InitVector(std.ln* t)
    {
        int* fields = (int*)t;
        fields[0] = 0;
        fields[1] = 0;
        fields[2] = 0;
        return t;
    }

    /// <summary>
    /// The allocator argument is never read, so the result is the same as InitVector.
    /// </summary>
    internal static unsafe std.ln* InitVectorWithAlloc(std.ln* t, std.lo* _Al)
    {
        int* fields = (int*)t;
        fields[0] = 0;
        fields[1] = 0;
        fields[2] = 0;
        return t;
    }

    /// <summary>
    /// The words are zeroed first so that byh starts from an empty layout at t.
    /// </summary>
    internal static unsafe std.ln* InitVectorWithCount(std.ln* t, uint _Count)
    {
        int* fields = (int*)t;
        fields[0] = 0;
        fields[1] = 0;
        fields[2] = 0;
        byh(t, _Count);
        return t;
    }

    /// <summary>
    /// Zeroes the layout, then hands the count and the fill value pointer to bxl. The allocator
    /// overload below does the same and ignores _Al.
    /// </summary>
    internal static unsafe std.ln* InitVectorWithFill(std.ln* t, uint _Count, OmneoRstpPortStateInformation* _Val)
    {
        int* fields = (int*)t;
        fields[0] = 0;
        fields[1] = 0;
        fields[2] = 0;
        bxl(t, _Count, _Val);
        return t;
    }

    internal static unsafe std.ln* InitVectorWithFillAlloc(std.ln* t, uint _Count, OmneoRstpPortStateInformation* _Val, std.lo* _Al)
    {
        int* fields = (int*)t;
        fields[0] = 0;
        fields[1] = 0;
        fields[2] = 0;
        bxl(t, _Count, _Val);
        return t;
    }

    /// <summary>
    /// The target is zeroed and then overwritten by MoveFromVector. Afterwards _Right holds three
    /// zero words and reads as empty.
    /// </summary>
    internal static unsafe std.ln* MoveConstructVector(std.ln* t, std.ln* _Right)
    {
        int* fields = (int*)t;
        fields[0] = 0;
        fields[1] = 0;
        fields[2] = 0;
        MoveFromVector(t, _Right);
        return t;
    }

    internal static unsafe std.ln* MoveConstructVectorWithAlloc(std.ln* t, std.ln* _Right, std.lo* _Al)
    {
        int* fields = (int*)t;
        fields[0] = 0;
        fields[1] = 0;
        fields[2] = 0;
        MoveFromVector(t, _Right);
        return t;
    }

    /// <summary>
    /// The self-check is needed. If t equals _Right, bzd would run on the source, and
    /// MoveFromVector would then copy and zero the same words, leaving only zeros.
    /// </summary>
    internal static unsafe std.ln* MoveAssignVector(std.ln* t, std.ln* _Right)
    {
        if (t != _Right)
        {
            bzd(t);
            MoveFromVector(t, _Right);
        }
        return t;
    }

    /// <summary>
    /// TransferContainerBase runs before the word copy. After the copy the source words are zeroed,
    /// so only t refers to the element block.
    /// </summary>
    internal static unsafe void MoveFromVector(std.ln* t, std.ln* _Right)
    {
        TransferContainerBase((std._Container_base0*)t, (std._Container_base0*)_Right);
        int* fields = (int*)t;
        int* rightFields = (int*)_Right;
        fields[0] = rightFields[0];
        fields[1] = rightFields[1];
        fields[2] = rightFields[2];
        rightFields[0] = 0;
        rightFields[1] = 0;
        rightFields[2] = 0;
    }

    /// <summary>
    /// Appends a copy of *_Val. The value may lie inside this array, and the inside test is first
    /// &lt;= _Val &lt; last with unsigned compares. For example, with first 1000 and last 1084, a
    /// _Val of 1056 is inside at index (1056-1000)/28 = 2.
    /// </summary>
    internal static unsafe void PushBack(std.ln* t, OmneoRstpPortStateInformation* _Val)
    {
        int* fields = (int*)t;
        uint last = (uint)fields[1];
        bool inside = (uint)_Val < last && (uint)fields[0] <= (uint)_Val;
        if (inside)
        {
            // The index is taken before bzc may run. The source address is then rebuilt from
            // fields[0], so the read uses the first word as it stands after bzc rather than the
            // address that was passed in.
            int index = ((int)_Val - fields[0]) / PortStateElementSize;
            // The array is full when last equals the bound word, and only then is bzc(t, 1u)
            // called before writing at last.
            if ((int)last == fields[2])
            {
                bzc(t, 1u);
            }
            OmneoRstpPortStateInformation* source = (OmneoRstpPortStateInformation*)(index * PortStateElementSize + fields[0]);
            OmneoRstpPortStateInformation* dest = (OmneoRstpPortStateInformation*)fields[1];
            bool constructed = false;
            // constructed becomes true only once gmp returns. If gmp throws, the finally block
            // calls delete on dest before the exception leaves, and last is not advanced.
            try
            {
                // A null slot address skips gmp, but last is still advanced by 28.
                if (dest != null)
                {
                    gmp(dest, source);
                }
                constructed = true;
            }
            finally
            {
                if (!constructed)
                {
                    delete((void*)dest, (void*)dest);
                }
            }
            // Advancing last by one element makes the new value count in Size.
            fields[1] += PortStateElementSize;
        }
        else
        {
            // For a value outside the array, _Val itself is handed to gmp. It is not rebased,
            // because it does not depend on the first word.
            if ((int)last == fields[2])
            {
                bzc(t, 1u);
            }
            OmneoRstpPortStateInformation* dest = (OmneoRstpPortStateInformation*)fields[1];
            bool constructed = false;
            try
            {
                if (dest != null)
                {
                    gmp(dest, _Val);
                }
                constructed = true;
            }
            finally
            {
                if (!constructed)
                {
                    delete((void*)dest, (void*)dest);
                }
            }
            fields[1] += PortStateElementSize;
        }
    }

    /// <summary>
    /// Forwards to cbz and returns the caller-supplied result slot so the call can be chained.
    /// </summary>
    internal static unsafe std.lk* InsertAt(std.ln* t, std.lk* result, std.li _Where, OmneoRstpPortStateInformation* _Val)
    {
        cbz(t, result, _Where, _Val);
        return result;
    }

    /// <summary>
    /// Uses the same check, construct and advance steps as PushBack, but gmp receives only the slot
    /// and no source value.
    /// </summary>
    internal static unsafe void AppendDefault(std.ln* t)
    {
        int* fields = (int*)t;
        if (fields[1] == fields[2])
        {
            bzc(t, 1u);
        }
        OmneoRstpPortStateInformation* dest = (OmneoRstpPortStateInformation*)fields[1];
        bool constructed = false;
        try
        {
            if (dest != null)
            {
                gmp(dest);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)dest, (void*)dest);
            }
        }
        fields[1] += PortStateElementSize;
    }

    internal static unsafe void ReleaseVector(std.ln* t)
    {
        bzd(t);
    }

    /// <summary>
    /// Counts whole elements between first and the bound. For example, first 1000 and bound 1140
    /// give 140/28 = 5.
    /// </summary>
    internal static unsafe uint Capacity(std.ln* t)
    {
        int* fields = (int*)t;
        return (uint)((fields[2] - fields[0]) / PortStateElementSize);
    }

    /// <summary>
    /// Counts the slots left between last and the bound. With last 1084 and bound 1140 the result
    /// is 2.
    /// </summary>
    internal static unsafe uint Remaining(std.ln* t)
    {
        int* fields = (int*)t;
        return (uint)((fields[2] - fields[1]) / PortStateElementSize);
    }

    /// <summary>
    /// Compares the bound with last, not first with last. It returns 1 while spare slots remain
    /// after last, and 0 when the array is full, which includes an all-zero layout.
    /// </summary>
    internal static unsafe uint GetNonEmptyFlag(std.ln* t)
    {
        int* fields = (int*)t;
        return fields[2] == fields[1] ? 0u : 1u;
    }

    /// <summary>
    /// An iterator is one int word copied from the layout. The begin variants copy word 0, and the
    /// end variants copy word 1.
    /// </summary>
    internal static unsafe std.lk* BeginIterator(std.ln* t, std.lk* result)
    {
        *(int*)result = *(int*)t;
        return result;
    }

    internal static unsafe std.li* BeginIteratorPtr(std.ln* t, std.li* result)
    {
        *(int*)result = *(int*)t;
        return result;
    }

    internal static unsafe std.lk* EndIterator(std.ln* t, std.lk* result)
    {
        *(int*)result = ((int*)t)[1];
        return result;
    }

    internal static unsafe std.li* EndIteratorPtr(std.ln* t, std.li* result)
    {
        *(int*)result = ((int*)t)[1];
        return result;
    }

    internal static unsafe std.li* GetFirstIterator(std.ln* t, std.li* result)
    {
        *(int*)result = *(int*)t;
        return result;
    }

    internal static unsafe std.li* GetLastIterator(std.ln* t, std.li* result)
    {
        *(int*)result = ((int*)t)[1];
        return result;
    }

    /// <summary>
    /// Does nothing when last already equals the bound. With no stored elements, bzd runs.
    /// Otherwise bzb receives the element count; for example, first 1000 and last 1084 pass 3.
    /// </summary>
    internal static unsafe void ShrinkToFit(std.ln* t)
    {
        int* fields = (int*)t;
        uint last = (uint)fields[1];
        if (fields[2] != (int)last)
        {
            uint first = (uint)fields[0];
            if (first == last)
            {
                bzd(t);
            }
            else
            {
                bzb(t, (uint)((int)(last - first) / PortStateElementSize));
            }
        }
    }

    /// <summary>
    /// The stored element count is (last - first) / 28, so 1084 - 1000 gives 3.
    /// </summary>
    internal static unsafe uint Size(std.ln* t)
    {
        int* fields = (int*)t;
        return (uint)((fields[1] - fields[0]) / PortStateElementSize);
    }

    /// <summary>
    /// The result does not depend on t; it is the same bound that allocation uses.
    /// </summary>
    internal static unsafe uint MaxSize(std.ln* t)
    {
        return MaxPortStateCount;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEmpty(std.ln* t)
    {
        int* fields = (int*)t;
        return fields[0] == fields[1];
    }

    /// <summary>
    /// result is returned untouched, and t is not read.
    /// </summary>
    internal static unsafe std.lo* GetAllocator(std.ln* t, std.lo* result)
    {
        return result;
    }

    /// <summary>
    /// The address is first + _Pos*28, computed in 32 bits with no range check. _Pos must be below
    /// Size to land on a stored element. For example, _Pos 2 from first 1000 gives 1056.
    /// IndexElement below computes the same address.
    /// </summary>
    internal static unsafe OmneoRstpPortStateInformation* ElementAt(std.ln* t, uint _Pos)
    {
        return (OmneoRstpPortStateInformation*)((int)(_Pos * (uint)PortStateElementSize) + *(int*)t);
    }

    internal static unsafe OmneoRstpPortStateInformation* IndexElement(std.ln* t, uint _Pos)
    {
        return (OmneoRstpPortStateInformation*)((int)(_Pos * (uint)PortStateElementSize) + *(int*)t);
    }

    /// <summary>
    /// Returns word 0 as a pointer, which is null for a zeroed layout. The three methods that
    /// follow return the same value.
    /// </summary>
    internal static unsafe OmneoRstpPortStateInformation* GetData(std.ln* t)
    {
        return (OmneoRstpPortStateInformation*)*(int*)t;
    }

    internal static unsafe OmneoRstpPortStateInformation* GetDataPtr(std.ln* t)
    {
        return (OmneoRstpPortStateInformation*)*(int*)t;
    }

    internal static unsafe OmneoRstpPortStateInformation* GetDataBase(std.ln* t)
    {
        return (OmneoRstpPortStateInformation*)*(int*)t;
    }

    internal static unsafe OmneoRstpPortStateInformation* GetDataStart(std.ln* t)
    {
        return (OmneoRstpPortStateInformation*)*(int*)t;
    }

    /// <summary>
    /// Has the same body as PushBack, including the inside test and the rebuilding of the source
    /// address from fields[0] after bzc.
    /// </summary>
    internal static unsafe void PushBackRef(std.ln* t, OmneoRstpPortStateInformation* _Val)
    {
        int* fields = (int*)t;
        uint last = (uint)fields[1];
        bool inside = (uint)_Val < last && (uint)fields[0] <= (uint)_Val;
        if (inside)
        {
            int index = ((int)_Val - fields[0]) / PortStateElementSize;
            if ((int)last == fields[2])
            {
                bzc(t, 1u);
            }
            OmneoRstpPortStateInformation* source = (OmneoRstpPortStateInformation*)(index * PortStateElementSize + fields[0]);
            OmneoRstpPortStateInformation* dest = (OmneoRstpPortStateInformation*)fields[1];
            bool constructed = false;
            try
            {
                if (dest != null)
                {
                    gmp(dest, source);
                }
                constructed = true;
            }
            finally
            {
                if (!constructed)
                {
                    delete((void*)dest, (void*)dest);
                }
            }
            fields[1] += PortStateElementSize;
        }
        else
        {
            if ((int)last == fields[2])
            {
                bzc(t, 1u);
            }
            OmneoRstpPortStateInformation* dest = (OmneoRstpPortStateInformation*)fields[1];
            bool constructed = false;
            try
            {
                if (dest != null)
                {
                    gmp(dest, _Val);
                }
                constructed = true;
            }
            finally
            {
                if (!constructed)
                {
                    delete((void*)dest, (void*)dest);
                }
            }
            fields[1] += PortStateElementSize;
        }
    }

    /// <summary>
    /// Forwards the count and the fill value to byw unchanged.
    /// </summary>
    internal static unsafe void AssignFill(std.ln* t, uint _Count, OmneoRstpPortStateInformation* _Val)
    {
        byw(t, _Count, _Val);
    }

    /// <summary>
    /// Passes a count of 1 to bze. InsertMany below passes the caller's count through.
    /// </summary>
    internal static unsafe std.lk* InsertOne(std.ln* t, std.lk* result, std.li _Where, OmneoRstpPortStateInformation* _Val)
    {
        bze(t, result, _Where, 1u, _Val);
        return result;
    }

    internal static unsafe std.lk* InsertMany(std.ln* t, std.lk* result, std.li _Where, uint _Count, OmneoRstpPortStateInformation* _Val)
    {
        bze(t, result, _Where, _Count, _Val);
        return result;
    }

    /// <summary>
    /// When the two objects differ, runs TransferContainerBase and then swaps the three words
    /// pairwise. No elements are copied.
    /// </summary>
    internal static unsafe void SwapVectors(std.ln* t, std.ln* _Right)
    {
        if (t != _Right)
        {
            TransferContainerBase((std._Container_base0*)t, (std._Container_base0*)_Right);
            int* fields = (int*)t;
            int* rightFields = (int*)_Right;
            int first = fields[0];
            fields[0] = rightFields[0];
            rightFields[0] = first;
            int last = fields[1];
            fields[1] = rightFields[1];
            rightFields[1] = last;
            int end = fields[2];
            fields[2] = rightFields[2];
            rightFields[2] = end;
        }
    }

    /// <summary>
    /// The new capacity is the current capacity plus half of it, raised to the requested count if
    /// that is larger. A capacity of 10 gives 15, so a request of 12 gets 15 and a request of 20
    /// gets 20. If adding half would pass MaxPortStateCount, grown becomes 0 and the request itself
    /// is returned. For example, with capacity 150,000,000 the half is 75,000,000 and
    /// MaxPortStateCount - half is 78,391,689, which is below the capacity.
    /// </summary>
    internal static unsafe uint GrowCapacity(std.ln* t, uint _Count)
    {
        int* fields = (int*)t;
        uint capacity = (uint)((fields[2] - fields[0]) / PortStateElementSize);
        uint half = capacity >> 1;
        uint grown;
        if (MaxPortStateCount - half < capacity)
        {
            grown = 0u;
        }
        else
        {
            grown = half + capacity;
        }
        return grown >= _Count ? grown : _Count;
    }

    /// <summary>
    /// Performs an unsigned half-open test, first &lt;= _Ptr &lt; last. A pointer equal to last,
    /// the end position, counts as outside.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsWithinBounds(std.ln* t, OmneoRstpPortStateInformation* _Ptr)
    {
        int* fields = (int*)t;
        return (uint)_Ptr < (uint)fields[1] && (uint)fields[0] <= (uint)_Ptr;
    }

    /// <summary>
    /// The body is empty and neither argument is read.
    /// </summary>
    internal static unsafe void ValidateRange(std.ln* t, OmneoRstpPortStateInformation* A_0, OmneoRstpPortStateInformation* A_1)
    {
    }

    internal static unsafe std.lo* GetAllocatorRef(std.lo* t)
    {
        return t;
    }

    /// <summary>
    /// Zeroes the three words like ClearHandle; the allocator argument is not read.
    /// </summary>
    internal static unsafe std.lm* InitLayoutAlloc(std.lm* t, std.lo* A_0)
    {
        int* fields = (int*)t;
        fields[0] = 0;
        fields[1] = 0;
        fields[2] = 0;
        return t;
    }

    internal static unsafe void NoOpLayout(std.lm* t, std.lr* A_0)
    {
    }

    internal static unsafe void NoOpLayoutCopy(std.lm* t, std.lm* A_0)
    {
    }

    internal static unsafe std.lr* GetLayoutRef(std.lm* t, std.lr* result)
    {
        return result;
    }

    /// <summary>
    /// Zeroes the three words at t, so first, last and bound all start at 0.
    /// </summary>
    internal static unsafe std.ll* InitEmpty(std.ll* t)
    {
        int* fields = (int*)t;
        fields[0] = 0;
        fields[1] = 0;
        fields[2] = 0;
        return t;
    }

    /// <summary>
    /// The list keeps its three words at byte offset 4. The count (last - first)/28 is narrowed to
    /// ushort, so counts above 65535 wrap.
    /// </summary>
    internal static unsafe ushort Count(NativeRstpPortStateList* t)
    {
        int* items = (int*)((byte*)t + 4);
        return (ushort)((items[1] - items[0]) / PortStateElementSize);
    }

    /// <summary>
    /// Uses the same address formula as ElementAt with a ushort position and no range check.
    /// PeekElement below is identical.
    /// </summary>
    internal static unsafe OmneoRstpPortStateInformation* GetElement(NativeRstpPortStateList* t, ushort position)
    {
        int* items = (int*)((byte*)t + 4);
        return (OmneoRstpPortStateInformation*)(position * PortStateElementSize + items[0]);
    }

    internal static unsafe OmneoRstpPortStateInformation* PeekElement(NativeRstpPortStateList* t, ushort position)
    {
        int* items = (int*)((byte*)t + 4);
        return (OmneoRstpPortStateInformation*)(position * PortStateElementSize + items[0]);
    }

    /// <summary>
    /// Passes the current count to bzu as the position, which is the index one past the last
    /// element.
    /// </summary>
    internal static unsafe void Add(NativeRstpPortStateList* t, OmneoRstpPortStateInformation* element)
    {
        int* items = (int*)((byte*)t + 4);
        bzu(t, (ushort)((items[1] - items[0]) / PortStateElementSize), element);
    }

    /// <summary>
    /// Hands the words embedded at offset 4 to byu.
    /// </summary>
    internal static unsafe void ClearItems(NativeRstpPortStateList* t)
    {
        byu((std.ln*)((byte*)t + 4));
    }

    /// <summary>
    /// Self-assignment skips hel. The list itself is returned so the call can be chained.
    /// </summary>
    internal static unsafe NativeRstpPortStateList* CopyFrom(NativeRstpPortStateList* t, NativeRstpPortStateList* source)
    {
        if (t != source)
        {
            hel((std.ln*)((byte*)t + 4), (std.ln*)((byte*)source + 4));
        }
        return t;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqualTo(NativeRstpPortStateList* t, NativeRstpPortStateList* rhs)
    {
        // Compares the two lists through cct on their embedded words. IsNotEqualTo below returns
        // the negation.
        return cct((std.ln*)((byte*)t + 4), (std.ln*)((byte*)rhs + 4));
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqualTo(NativeRstpPortStateList* t, NativeRstpPortStateList* rhs)
    {
        return !cct((std.ln*)((byte*)t + 4), (std.ln*)((byte*)rhs + 4));
    }

    internal static unsafe std.lo* AssignAllocator(std.lo* t, std.lo* A_0)
    {
        return t;
    }

    internal static unsafe std.lr* GetRebinder(std.lr* t, std.lr* result)
    {
        return result;
    }

    internal static unsafe std.lr* GetSelf(std.lr* t)
    {
        return t;
    }

    internal static unsafe OmneoRstpPortStateInformation* AllocateNodes(std.lr* t, uint _Count)
    {
        void* block = null;
        if (_Count != 0u)
        {
            if (MaxPortStateCount < _Count || (block = @new(_Count * (uint)PortStateElementSize)) == null)
            {
                gjb();
                return null;
            }
        }
        return (OmneoRstpPortStateInformation*)block;
    }

    /// <summary>
    /// _Count is not used, and only the pointer is passed to delete.
    /// </summary>
    internal static unsafe void DeallocateNodes(std.lr* t, OmneoRstpPortStateInformation* _Ptr, uint _Count)
    {
        delete((void*)_Ptr);
    }

    /// <summary>
    /// Runs gmp on the slot alone, inside the same guard as the append paths. A null _Ptr skips the
    /// call, and a throw from gmp leads to delete on _Ptr.
    /// </summary>
    internal static unsafe void ConstructDefault(std.lr* t, OmneoRstpPortStateInformation* _Ptr)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gmp(_Ptr);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)_Ptr, (void*)_Ptr);
            }
        }
    }

    internal static unsafe uint MaxAllocations(std.lr* t)
    {
        return MaxPortStateCount;
    }

    /// <summary>
    /// The iterator stores only the element address, and _Pvector is ignored.
    /// </summary>
    internal static unsafe std.li* InitIterator(std.li* t, OmneoRstpPortStateInformation* _Parg, std._Container_base0* _Pvector)
    {
        *(int*)t = (int)_Parg;
        return t;
    }

    internal static unsafe OmneoRstpPortStateInformation* GetIteratorPtr(std.li* t)
    {
        return (OmneoRstpPortStateInformation*)*(int*)t;
    }

    /// <summary>
    /// Moves the stored address forward by one element, which is 28 bytes.
    /// </summary>
    internal static unsafe std.li* Increment(std.li* t)
    {
        *(int*)t += PortStateElementSize;
        return t;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqual(std.li* t, std.li* _Right)
    {
        return *(int*)t == *(int*)_Right;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqual(std.li* t, std.li* _Right)
    {
        return *(int*)t != *(int*)_Right;
    }

    internal static unsafe std.lk* InitConstIterator(std.lk* t, OmneoRstpPortStateInformation* _Parg, std._Container_base0* _Pvector)
    {
        *(int*)t = (int)_Parg;
        return t;
    }

    internal static unsafe OmneoRstpPortStateInformation* GetConstPtr(std.lk* t)
    {
        return (OmneoRstpPortStateInformation*)*(int*)t;
    }

    /// <summary>
    /// The size parameter is ignored, and the pointer alone goes to delete.
    /// </summary>
    internal static unsafe void DeallocateBlock(std.lo* t, OmneoRstpPortStateInformation* _Ptr, uint __unnamed001)
    {
        delete((void*)_Ptr);
    }

    internal static unsafe OmneoRstpPortStateInformation* AllocateBlock(std.lo* t, uint _Count)
    {
        void* block = null;
        if (_Count != 0u)
        {
            if (MaxPortStateCount < _Count || (block = @new(_Count * (uint)PortStateElementSize)) == null)
            {
                gjb();
                return null;
            }
        }
        return (OmneoRstpPortStateInformation*)block;
    }

    internal static unsafe std.lr* GetRebinderFor(std.lr* t, std.lo* _Right)
    {
        return t;
    }

    internal static unsafe uint MaxAllocBlocks(std.lo* _Al)
    {
        return MaxPortStateCount;
    }

    internal static unsafe std.lo* SelectAllocator(std.lo* t, std.lo* _Al)
    {
        return t;
    }

    /// <summary>
    /// Multiplies _Off by -28, so an _Off of 2 moves back 56 bytes and a negative _Off moves
    /// forward.
    /// </summary>
    internal static unsafe std.li* OffsetBackward(std.li* t, int _Off)
    {
        *(int*)t += _Off * -PortStateElementSize;
        return t;
    }

    internal static unsafe void NoOpIterator(std.li* t, std.li* A_0)
    {
    }

    /// <summary>
    /// Multiplies _Off by 28, so an _Off of 3 moves forward 84 bytes and a negative _Off moves
    /// back.
    /// </summary>
    internal static unsafe std.lk* OffsetForward(std.lk* t, int _Off)
    {
        *(int*)t += _Off * PortStateElementSize;
        return t;
    }

    internal static unsafe std.lk* OffsetBackwardConst(std.lk* t, int _Off)
    {
        *(int*)t += _Off * -PortStateElementSize;
        return t;
    }

    internal static unsafe std.lo* GetAllocatorCopy(std.lo* t, std.lo* result)
    {
        return result;
    }

    internal static unsafe uint MaxAllocCount(std.lo* t)
    {
        return MaxPortStateCount;
    }

    internal static unsafe std.li* OffsetForwardIter(std.li* t, int _Off)
    {
        *(int*)t += _Off * PortStateElementSize;
        return t;
    }

    internal static unsafe OmneoRstpPortStateInformation* IdentityPointer(OmneoRstpPortStateInformation* _Val)
    {
        return _Val;
    }

    internal static unsafe std.ln* IdentityVector(std.ln* _Arg)
    {
        return _Arg;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsAlwaysFalse(std.lr* _Left, std.lr* _Right)
    {
        return false;
    }

    internal static unsafe OmneoRstpPortStateInformation* IdentityValue(OmneoRstpPortStateInformation* _Val)
    {
        return _Val;
    }

    internal static unsafe OmneoRstpPortStateInformation* IdentityArg(OmneoRstpPortStateInformation* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Runs gmp with the slot and _V0 under the null and exception guard. The three other
    /// ConstructValue methods in this file have the same body.
    /// </summary>
    internal static unsafe void ConstructAtValue(std.lr* t, OmneoRstpPortStateInformation* _Ptr, OmneoRstpPortStateInformation* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gmp(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)_Ptr, (void*)_Ptr);
            }
        }
    }

    internal static unsafe OmneoRstpPortStateInformation* IdentityRef(OmneoRstpPortStateInformation* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Walks the source from _First to _Last in 28-byte steps and calls gmr on each dest and source
    /// pair. It returns the slot after the last one written, so 3 elements copied to dest 2000
    /// return 2084. An empty range returns _Dest.
    /// </summary>
    internal static unsafe OmneoRstpPortStateInformation* CopyRange(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Last, OmneoRstpPortStateInformation* _Dest)
    {
        OmneoRstpPortStateInformation* dest = _Dest;
        OmneoRstpPortStateInformation* source = _First;
        while (source != _Last)
        {
            gmr(dest, source);
            dest = (OmneoRstpPortStateInformation*)((byte*)dest + PortStateElementSize);
            source = (OmneoRstpPortStateInformation*)((byte*)source + PortStateElementSize);
        }
        return dest;
    }

    /// <summary>
    /// Builds a default iterator tag and forwards the range, the allocator and a literal 0 to cds.
    /// </summary>
    internal static unsafe void DestroyCount(OmneoRstpPortStateInformation* _First, uint _Count, std.lr* _Al)
    {
        std._Nonscalar_ptr_iterator_tag tag = default(std._Nonscalar_ptr_iterator_tag);
        cds(_First, _Count, _Al, 0, tag);
    }

    internal static unsafe void ConstructValueAt(std.lr* t, OmneoRstpPortStateInformation* _Ptr, OmneoRstpPortStateInformation* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gmp(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)_Ptr, (void*)_Ptr);
            }
        }
    }

    internal static unsafe void ConstructValueAtAlt(std.lr* t, OmneoRstpPortStateInformation* _Ptr, OmneoRstpPortStateInformation* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gmp(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)_Ptr, (void*)_Ptr);
            }
        }
    }

    /// <summary>
    /// Runs the same loop as CopyRange and returns the same end slot.
    /// </summary>
    internal static unsafe OmneoRstpPortStateInformation* CopyRangeUnchecked(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Last, OmneoRstpPortStateInformation* _Dest)
    {
        OmneoRstpPortStateInformation* dest = _Dest;
        OmneoRstpPortStateInformation* source = _First;
        while (source != _Last)
        {
            gmr(dest, source);
            dest = (OmneoRstpPortStateInformation*)((byte*)dest + PortStateElementSize);
            source = (OmneoRstpPortStateInformation*)((byte*)source + PortStateElementSize);
        }
        return dest;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsAlwaysTrue(std.lr* _Left, std.lr* _Right)
    {
        return true;
    }

    /// <summary>
    /// Exchanges the two pointer values stored at the given addresses.
    /// </summary>
    internal static unsafe void SwapPointers2(OmneoRstpPortStateInformation** _Left, OmneoRstpPortStateInformation** _Right)
    {
        OmneoRstpPortStateInformation* held = *_Left;
        *_Left = *_Right;
        *_Right = held;
    }

    internal static unsafe std.ln* IdentityVectorAlt(std.ln* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Calls gmr on each slot in [_First, _Last) with the same _Val. An empty range does nothing.
    /// </summary>
    internal static unsafe void FillRange2(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Last, OmneoRstpPortStateInformation* _Val)
    {
        OmneoRstpPortStateInformation* current = _First;
        while (current != _Last)
        {
            gmr(current, _Val);
            current = (OmneoRstpPortStateInformation*)((byte*)current + PortStateElementSize);
        }
    }

    /// <summary>
    /// Both pointers step back 28 bytes before each gmr, so the element just before _Last pairs
    /// with the slot just before _Dest. It returns the lowest slot written; for example, 3 elements
    /// with a _Dest of 2084 return 2000.
    /// </summary>
    internal static unsafe OmneoRstpPortStateInformation* CopyBackward(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Last, OmneoRstpPortStateInformation* _Dest)
    {
        OmneoRstpPortStateInformation* dest = _Dest;
        OmneoRstpPortStateInformation* source = _Last;
        while (source != _First)
        {
            source = (OmneoRstpPortStateInformation*)((byte*)source - PortStateElementSize);
            dest = (OmneoRstpPortStateInformation*)((byte*)dest - PortStateElementSize);
            gmr(dest, source);
        }
        return dest;
    }

    /// <summary>
    /// Forwards to ced with a default tag and a literal 0.
    /// </summary>
    internal static unsafe void FillCount(OmneoRstpPortStateInformation* _First, uint _Count, OmneoRstpPortStateInformation* _Pval, std.lr* _Al)
    {
        std._Nonscalar_ptr_iterator_tag tag = default(std._Nonscalar_ptr_iterator_tag);
        ced(_First, _Count, _Pval, _Al, 0, tag);
    }

    /// <summary>
    /// The offset is a ushort, so the iterator only moves forward. An _Off of 2 adds 56 bytes.
    /// </summary>
    internal static unsafe void AdvanceIterator(std.lk* _Where, ushort _Off)
    {
        *(int*)_Where += _Off * PortStateElementSize;
    }

    /// <summary>
    /// Calls gmp with the slot alone, under the same guard as ConstructDefault. _Al is not read.
    /// </summary>
    internal static unsafe void DestroyOne(std.lo* _Al, OmneoRstpPortStateInformation* _Ptr)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gmp(_Ptr);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)_Ptr, (void*)_Ptr);
            }
        }
    }

    /// <summary>
    /// Follows the same allocation rules as AllocateNodes, and the second parameter is never read.
    /// </summary>
    internal static unsafe OmneoRstpPortStateInformation* AllocateArray(uint _Count, OmneoRstpPortStateInformation* __unnamed001)
    {
        void* block = null;
        if (_Count != 0u)
        {
            if (MaxPortStateCount < _Count || (block = @new(_Count * (uint)PortStateElementSize)) == null)
            {
                gjb();
                return null;
            }
        }
        return (OmneoRstpPortStateInformation*)block;
    }

    internal static unsafe void ConstructDefaultAt(std.lo* t, OmneoRstpPortStateInformation* _Ptr)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gmp(_Ptr);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)_Ptr, (void*)_Ptr);
            }
        }
    }

    /// <summary>
    /// Builds a default tag and returns the result of ceo for the iterator range.
    /// </summary>
    internal static unsafe OmneoRstpPortStateInformation* UninitCopy(std.li _First, std.li _Last, OmneoRstpPortStateInformation* _Dest, std.lr* _Al)
    {
        std._Nonscalar_ptr_iterator_tag tag = default(std._Nonscalar_ptr_iterator_tag);
        return ceo(_First, _Last, _Dest, _Al, tag);
    }

    internal static unsafe void ConstructValueInBlock(std.lo* _Al, OmneoRstpPortStateInformation* _Ptr, OmneoRstpPortStateInformation* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gmp(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)_Ptr, (void*)_Ptr);
            }
        }
    }

    /// <summary>
    /// Follows the same check, construct and advance steps as AppendDefault. Unlike PushBack it has
    /// no inside test, so _V0 goes to gmp as given.
    /// </summary>
    internal static unsafe void EmplaceBack(std.ln* t, OmneoRstpPortStateInformation* _V0)
    {
        int* fields = (int*)t;
        if (fields[1] == fields[2])
        {
            bzc(t, 1u);
        }
        OmneoRstpPortStateInformation* dest = (OmneoRstpPortStateInformation*)fields[1];
        bool constructed = false;
        try
        {
            if (dest != null)
            {
                gmp(dest, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)dest, (void*)dest);
            }
        }
        fields[1] += PortStateElementSize;
    }

    internal static unsafe std.random_access_iterator_tag* IdentityTag(std.random_access_iterator_tag* t, std.lk* A_0)
    {
        return t;
    }

    /// <summary>
    /// Drops the tag and calls the five-argument RotateRange overload with two null extra
    /// arguments.
    /// </summary>
    internal static unsafe void RotateRange(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Mid, OmneoRstpPortStateInformation* _Last, std.random_access_iterator_tag __unnamed003)
    {
        RotateRange(_First, _Mid, _Last, null, null);
    }

    /// <summary>
    /// The int offset may be negative, which moves the iterator back in 28-byte steps.
    /// </summary>
    internal static unsafe void OffsetIterator(std.lk* _Where, int _Off)
    {
        *(int*)_Where += _Off * PortStateElementSize;
    }

    /// <summary>
    /// Returns a default tag, and both arguments are unused.
    /// </summary>
    internal static unsafe std._Nonscalar_ptr_iterator_tag MakeIteratorTag(OmneoRstpPortStateInformation* A_0, OmneoRstpPortStateInformation* A_1)
    {
        return default(std._Nonscalar_ptr_iterator_tag);
    }

    /// <summary>
    /// Runs the same loop as CopyRange but advances the parameters themselves. It returns the slot
    /// after the last one written.
    /// </summary>
    internal static unsafe OmneoRstpPortStateInformation* CopyRangeTagged(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Last, OmneoRstpPortStateInformation* _Dest, std._Nonscalar_ptr_iterator_tag __unnamed003)
    {
        while (_First != _Last)
        {
            gmr(_Dest, _First);
            _Dest = (OmneoRstpPortStateInformation*)((byte*)_Dest + PortStateElementSize);
            _First = (OmneoRstpPortStateInformation*)((byte*)_First + PortStateElementSize);
        }
        return _Dest;
    }

    /// <summary>
    /// Builds a default tag and returns the result of cew.
    /// </summary>
    internal static unsafe OmneoRstpPortStateInformation* UninitCopyRange(OmneoRstpPortStateInformation* _First, OmneoRstpPortStateInformation* _Last, OmneoRstpPortStateInformation* _Dest, std.lr* _Al)
    {
        std._Nonscalar_ptr_iterator_tag tag = default(std._Nonscalar_ptr_iterator_tag);
        return cew(_First, _Last, _Dest, _Al, tag);
    }

    /// <summary>
    /// Returns null whatever the argument is.
    /// </summary>
    internal static unsafe OmneoRstpPortStateInformation* NullPointer2(OmneoRstpPortStateInformation* A_0)
    {
        return null;
    }

    internal static unsafe OmneoRstpPortStateInformation* IdentityPointerAlt(OmneoRstpPortStateInformation* _Arg)
    {
        return _Arg;
    }

    internal static unsafe void ConstructValueAtBlock(std.lo* _Al, OmneoRstpPortStateInformation* _Ptr, OmneoRstpPortStateInformation* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gmp(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)_Ptr, (void*)_Ptr);
            }
        }
    }

    internal static unsafe OmneoRstpPortStateInformation* IdentityPointerRef(OmneoRstpPortStateInformation* _Arg)
    {
        return _Arg;
    }
}
