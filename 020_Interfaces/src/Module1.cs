/*
 * Low-level pointer helpers that fill, copy, move, rotate, construct and step through contiguous
 * arrays of ushort, uint and 24-byte record elements. Each iterator, position or cursor wrapper is
 * read and advanced through the raw pointer held in its first field. The rotations find gcd(count,
 * shift) cycles and move elements along each one, and the ...ReturnEnd wrappers report where the
 * old first element ends up. A second group connects native node events to managed code.
 * StoreEventHandler keeps a managed handler behind a GCHandle in a holder, the Invoke methods
 * recover that handler from 4 bytes into the native handler and forward each event to it, and
 * FreeEventHandler releases it. The rest zero or fill fixed layouts by byte offset, including
 * container vectors whose three pointer slots are handed from one vector to another.
 */
using System;
using System.Diagnostics;
using System.Security;
using System.Runtime.InteropServices;
using Ixdalin.Omneo.HostInterface.Interfaces;

internal partial class Module1
{
    /// <summary>
    /// Byte stride of one record element. Every record step, distance and rotation offset scales by
    /// it, so two record pointers 72 bytes apart count as 3 elements. AssignRedundantDevice and
    /// AssignSubdomainItem also use it as their field spacing.
    /// </summary>
    private const int StdStringSize = 24;

    /// <summary>
    /// Writes the value at _Pval into _Count consecutive slots starting at _First, reading it again
    /// on each pass. A count of zero writes nothing. The allocator, unused pointer and tag are
    /// never read. Unlike FillUShorts and FillUInts2, it returns no end pointer.
    /// </summary>
    internal static unsafe void FillUInts(uint* _First, uint _Count, uint* _Pval, std.UIntRangeAllocator* allocator, uint* unused, std._Scalar_ptr_iterator_tag tag)
    {
        uint* destination = _First;
        for (uint remaining = _Count; remaining > 0u; remaining--)
        {
            *destination = *_Pval;
            destination++;
        }
    }

    /// <summary>
    /// Passes the slot and source to duk only when _Ptr is non-null, so a null target is a silent
    /// no-op. ConstructRecordAtFrom takes the same path, while ConstructRecordAt uses djy instead.
    /// </summary>
    internal static unsafe void ConstructRecordAtCopy(std.RecordAllocator* allocator, std.StdString* _Ptr, std.StdString* _Val)
    {
        if (_Ptr != null)
        {
            duk(_Ptr, _Val);
        }
    }

    /// <summary>
    /// The integer assign and construct helpers copy the pointed-to value and skip the write when
    /// the target is null. None of them reads its allocator argument.
    /// </summary>
    internal static unsafe void AssignUShortAt(std.UShortAllocator* allocator, ushort* _Ptr, ushort* _Val)
    {
        if (_Ptr != null)
        {
            *_Ptr = *_Val;
        }
    }

    internal static unsafe void AssignUIntAt(std.UIntAllocator* allocator, uint* _Ptr, uint* _Val)
    {
        if (_Ptr != null)
        {
            *_Ptr = *_Val;
        }
    }

    /// <summary>
    /// Every iterator, position and cursor wrapper stores its element pointer as the first field,
    /// so reading it is a reinterpretation of the wrapper's address as a pointer-to-pointer.
    /// </summary>
    internal static unsafe std.StdString* ReadRecordIteratorPointer(std.RecordIterator* iterator)
    {
        return *(std.StdString**)iterator;
    }

    internal static unsafe ushort* ReadUShortIteratorPointer(std.UShortIterator* iterator)
    {
        return *(ushort**)iterator;
    }

    internal static unsafe uint* ReadUIntIteratorPointer(std.UIntIterator* iterator)
    {
        return *(uint**)iterator;
    }

    /// <summary>
    /// Returns a default tag without reading either argument, so the result carries no data from
    /// them.
    /// </summary>
    internal static unsafe std._Nonscalar_ptr_iterator_tag MakeRecordNonscalarTag(std.RecordPosition* position, std.StdString** pointer)
    {
        return default(std._Nonscalar_ptr_iterator_tag);
    }

    /// <summary>
    /// Returns the tag pointer it was given unchanged and never reads the cursor.
    /// </summary>
    internal static unsafe std.random_access_iterator_tag* IdentityIterator(std.random_access_iterator_tag* tag, std.RecordCursor* cursor)
    {
        return tag;
    }

    internal static unsafe void ConstructRecordAt(std.RecordAllocator* allocator, std.StdString* _Ptr, std.StdString* _V0)
    {
        if (_Ptr != null)
        {
            djy(_Ptr, _V0);
        }
    }

    /// <summary>
    /// Returns null whatever record is passed in.
    /// </summary>
    internal static unsafe int* NullRecordPointer(std.StdString* record)
    {
        return null;
    }

    /// <summary>
    /// Rotates the record range in place so that the element at _Mid becomes first, moving elements
    /// along gcd(count, shift) independent cycles. distanceTag and valueTag are not read. Unlike
    /// the integer versions, each step in a cycle calls dok rather than doing an inline three-line
    /// exchange.
    /// </summary>
    internal static unsafe void RotateRecords(std.StdString* _First, std.StdString* _Mid, std.StdString* _Last, int* distanceTag, std.StdString* valueTag)
    {
        // Both lengths are byte differences divided by the stride. For example, 48 bytes from
        // _First to _Mid gives a shift of 2.
        int shift = (int)(((byte*)_Mid - (byte*)_First) / StdStringSize);
        int count = (int)(((byte*)_Last - (byte*)_First) / StdStringSize);
        int factor = count;
        // Euclid's algorithm on (count, shift) leaves their greatest common divisor in factor,
        // which is the number of cycles. For count 6 and shift 4 it computes 6%4=2, then 4%2=0,
        // and ends with factor 2.
        for (int divisor = shift; divisor != 0; )
        {
            int remainder = factor % divisor;
            factor = divisor;
            divisor = remainder;
        }
        // Skips all work when the rotation changes nothing. A shift of 0, or a shift equal to
        // count, leaves factor equal to count, and an empty range leaves factor at 0.
        if (factor < count && 0 < factor)
        {
            int shiftBytes = shift * StdStringSize;
            // Cycles start at _First + factor and move back one element per cycle. Together they
            // cover each residue class of position modulo factor exactly once.
            std.StdString* start = (std.StdString*)((byte*)_First + factor * StdStringSize);
            do
            {
                std.StdString* hole = start;
                // The first partner lies shift elements ahead, wrapping to _First when that lands
                // exactly on _Last.
                std.StdString* next = (byte*)start + shiftBytes != (byte*)_Last
                    ? (std.StdString*)((byte*)start + shiftBytes)
                    : _First;
                do
                {
                    dok(hole, next);
                    hole = next;
                    // Advances next by shift modulo count. If shift elements or fewer remain
                    // before _Last, next wraps to _First plus the overshoot. With count 5 and
                    // shift 2, a partner at index 3 has 2 remaining and moves to index 0.
                    int remaining = (int)(((byte*)_Last - (byte*)next) / StdStringSize);
                    if (shift < remaining)
                    {
                        next = (std.StdString*)((byte*)next + shiftBytes);
                    }
                    else
                    {
                        next = (std.StdString*)((byte*)_First + (shift - remaining) * StdStringSize);
                    }
                }
                while (next != start);
                // A cycle ends once the walk returns to its start, and factor then counts down the
                // cycles still to run.
                factor--;
                start = (std.StdString*)((byte*)start - StdStringSize);
            }
            while (factor > 0);
        }
    }

    /// <summary>
    /// Moves the stored pointer by _Off whole records, so an offset of -2 steps back 48 bytes. The
    /// tag is ignored.
    /// </summary>
    internal static unsafe void AdvanceRecordIterator(std.RecordIterator* _Where, int _Off, std.random_access_iterator_tag tag)
    {
        *(byte**)_Where += _Off * StdStringSize;
    }

    internal static unsafe void ConstructRecordAtFrom(std.RecordAllocator* allocator, std.StdString* _Ptr, std.StdString* _V0)
    {
        if (_Ptr != null)
        {
            duk(_Ptr, _V0);
        }
    }

    /// <summary>
    /// Calls djz on the slot with no null check, unlike the construct helpers.
    /// </summary>
    internal static unsafe void DestroyRecord(std.RecordAllocator* allocator, std.StdString* _Ptr)
    {
        djz(_Ptr);
    }

    /// <summary>
    /// Returns its argument unchanged.
    /// </summary>
    internal static unsafe std.StdString** IdentityRecordPointerRef(std.StdString** _Arg)
    {
        return _Arg;
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag MakeUShortNonscalarTag(std.UShortPosition* position, ushort** pointer)
    {
        return default(std._Nonscalar_ptr_iterator_tag);
    }

    internal static unsafe std.random_access_iterator_tag* IdentityUShortIterator(std.random_access_iterator_tag* tag, std.UShortCursor* cursor)
    {
        return tag;
    }

    internal static unsafe void ConstructUShortAt(std.UShortAllocator* allocator, ushort* _Ptr, ushort* _V0)
    {
        if (_Ptr != null)
        {
            *_Ptr = *_V0;
        }
    }

    internal static unsafe int* NullUShortPointer(ushort* value)
    {
        return null;
    }

    /// <summary>
    /// Uses the same gcd-cycle rotation as RotateRecords, but typed pointer arithmetic does the
    /// element scaling and each step is an explicit exchange. For [a,b,c,d,e] with _Mid at c,
    /// factor comes out as 1. The single cycle starting at index 1 swaps indices (1,3), (3,0),
    /// (0,2) and (2,4), leaving [c,d,e,a,b].
    /// </summary>
    internal static unsafe void RotateUShorts(ushort* _First, ushort* _Mid, ushort* _Last, int* distanceTag, ushort* valueTag)
    {
        int shift = (int)(_Mid - _First);
        int count = (int)(_Last - _First);
        int factor = count;
        for (int divisor = shift; divisor != 0; )
        {
            int remainder = factor % divisor;
            factor = divisor;
            divisor = remainder;
        }
        if (factor < count && 0 < factor)
        {
            ushort* start = _First + factor;
            do
            {
                ushort* hole = start;
                // The wrap to _First covers a start whose partner would land exactly at _Last.
                ushort* next = start + shift != _Last ? start + shift : _First;
                do
                {
                    ushort value = *hole;
                    *hole = *next;
                    *next = value;
                    hole = next;
                    // Counts the elements from next to the end. This decides whether adding shift
                    // stays in range or has to wrap to the front.
                    int remaining = (int)(_Last - next);
                    if (shift < remaining)
                    {
                        next = next + shift;
                    }
                    else
                    {
                        next = _First + (shift - remaining);
                    }
                }
                while (next != start);
                factor--;
                // Each later cycle starts one element earlier, down to _First + 1.
                start--;
            }
            while (factor > 0);
        }
    }

    /// <summary>
    /// Typed pointer addition already scales by 2 bytes, so _Off counts elements.
    /// </summary>
    internal static unsafe void AdvanceUShortIterator(std.UShortIterator* _Where, int _Off, std.random_access_iterator_tag tag)
    {
        *(ushort**)_Where += _Off;
    }

    /// <summary>
    /// Moves the whole range with a single memmove of (Last-First)*2 bytes, then returns the
    /// pointer memmove yields advanced by that byte count. Three elements move 6 bytes, and equal
    /// _First and _Last move nothing. The allocator and tag are unused.
    /// </summary>
    internal static unsafe ushort* MoveUShorts(ushort* _First, ushort* _Last, ushort* _Dest, std.UShortRangeAllocator* allocator, std._Scalar_ptr_iterator_tag tag)
    {
        uint byteCount = (uint)((_Last - _First) * sizeof(ushort));
        return (ushort*)((byte*)memmove(_Dest, _First, byteCount) + byteCount);
    }

    /// <summary>
    /// Stores *_Val into _Count consecutive slots and returns the first slot past them, so a _Count
    /// of 0 returns _Dest unchanged.
    /// </summary>
    internal static unsafe ushort* FillUShorts(ushort* _Dest, uint _Count, ushort* _Val)
    {
        for (; _Count > 0u; _Count--)
        {
            *_Dest = *_Val;
            _Dest++;
        }
        return _Dest;
    }

    internal static unsafe void ConstructUShortAtFrom(std.UShortAllocator* allocator, ushort* _Ptr, ushort* _V0)
    {
        if (_Ptr != null)
        {
            *_Ptr = *_V0;
        }
    }

    /// <summary>
    /// Plain integers need no teardown, so this does nothing. DestroyUInt does the same.
    /// </summary>
    internal static unsafe void DestroyUShort(std.UShortAllocator* allocator, ushort* _Ptr)
    {
    }

    internal static unsafe ushort** IdentityUShortPointerRef(ushort** _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Does the same work as MoveUShorts. The allocator, unused pointer and tag are not read.
    /// </summary>
    internal static unsafe ushort* CopyUShortRange(ushort* _First, ushort* _Last, ushort* _Dest, std.UShortRangeAllocator* allocator, ushort* unused, std._Scalar_ptr_iterator_tag tag)
    {
        uint byteCount = (uint)((_Last - _First) * sizeof(ushort));
        return (ushort*)((byte*)memmove(_Dest, _First, byteCount) + byteCount);
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag MakeUIntNonscalarTag(std.UIntPosition* position, uint** pointer)
    {
        return default(std._Nonscalar_ptr_iterator_tag);
    }

    internal static unsafe std.random_access_iterator_tag* IdentityUIntIterator(std.random_access_iterator_tag* tag, std.UIntCursor* cursor)
    {
        return tag;
    }

    internal static unsafe void ConstructUIntAt(std.UIntAllocator* allocator, uint* _Ptr, uint* _V0)
    {
        if (_Ptr != null)
        {
            *_Ptr = *_V0;
        }
    }

    internal static unsafe int* NullUIntPointer(uint* value)
    {
        return null;
    }

    /// <summary>
    /// Follows the same steps as RotateUShorts, over 4-byte uint elements.
    /// </summary>
    internal static unsafe void RotateUInts(uint* _First, uint* _Mid, uint* _Last, int* distanceTag, uint* valueTag)
    {
        int shift = (int)(_Mid - _First);
        int count = (int)(_Last - _First);
        int factor = count;
        for (int divisor = shift; divisor != 0; )
        {
            int remainder = factor % divisor;
            factor = divisor;
            divisor = remainder;
        }
        if (factor < count && 0 < factor)
        {
            uint* start = _First + factor;
            do
            {
                uint* hole = start;
                uint* next = start + shift != _Last ? start + shift : _First;
                do
                {
                    uint value = *hole;
                    *hole = *next;
                    *next = value;
                    hole = next;
                    int remaining = (int)(_Last - next);
                    if (shift < remaining)
                    {
                        next = next + shift;
                    }
                    else
                    {
                        next = _First + (shift - remaining);
                    }
                }
                while (next != start);
                factor--;
                start--;
            }
            while (factor > 0);
        }
    }

    internal static unsafe void AdvanceUIntIterator(std.UIntIterator* _Where, int _Off, std.random_access_iterator_tag tag)
    {
        *(uint**)_Where += _Off;
    }

    /// <summary>
    /// The same memmove-based move as MoveUShorts, with 4-byte elements, so three elements move 12
    /// bytes.
    /// </summary>
    internal static unsafe uint* MoveUInts(uint* _First, uint* _Last, uint* _Dest, std.UIntRangeAllocator* allocator, std._Scalar_ptr_iterator_tag tag)
    {
        uint byteCount = (uint)((_Last - _First) * sizeof(uint));
        return (uint*)((byte*)memmove(_Dest, _First, byteCount) + byteCount);
    }

    /// <summary>
    /// Behaves like FillUShorts for uint and returns the end of the filled run.
    /// </summary>
    internal static unsafe uint* FillUInts2(uint* _Dest, uint _Count, uint* _Val)
    {
        for (; _Count > 0u; _Count--)
        {
            *_Dest = *_Val;
            _Dest++;
        }
        return _Dest;
    }

    internal static unsafe void ConstructUIntAtFrom(std.UIntAllocator* allocator, uint* _Ptr, uint* _V0)
    {
        if (_Ptr != null)
        {
            *_Ptr = *_V0;
        }
    }

    internal static unsafe void DestroyUInt(std.UIntAllocator* allocator, uint* _Ptr)
    {
    }

    internal static unsafe uint** IdentityUIntPointerRef(uint** _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Does the same work as MoveUInts. The allocator, unused pointer and tag are ignored.
    /// </summary>
    internal static unsafe uint* CopyUIntRange(uint* _First, uint* _Last, uint* _Dest, std.UIntRangeAllocator* allocator, uint* unused, std._Scalar_ptr_iterator_tag tag)
    {
        uint byteCount = (uint)((_Last - _First) * sizeof(uint));
        return (uint*)((byte*)memmove(_Dest, _First, byteCount) + byteCount);
    }

    /// <summary>
    /// Calls djz on the record, then calls delete on it only when bit 0 of flags is set. Higher
    /// bits are ignored. The same address is returned in both cases.
    /// </summary>
    internal static unsafe void* ReleaseRecord(std.StdString* record, uint flags)
    {
        djz(record);
        if ((flags & 1u) != 0u)
        {
            delete(record);
        }
        return record;
    }

    /// <summary>
    /// Steps a record position one stride (24 bytes) forward in place and returns the same position
    /// pointer, so calls can be chained.
    /// </summary>
    internal static unsafe std.RecordPosition* IncrementRecordPosition(std.RecordPosition* position)
    {
        *(byte**)position += StdStringSize;
        return position;
    }

    /// <summary>
    /// Counts whole records between the two stored pointers. A gap of 72 bytes gives 3, and the
    /// result is negative when iterator lies before _Right.
    /// </summary>
    internal static unsafe int RecordPointerDistance(std.RecordIterator* iterator, std.RecordPosition* _Right)
    {
        return (int)((*(byte**)iterator - *(byte**)_Right) / StdStringSize);
    }

    /// <summary>
    /// Integer positions, iterators and cursors step by one element through typed arithmetic, which
    /// already scales by 2 or 4 bytes.
    /// </summary>
    internal static unsafe std.UShortPosition* IncrementUShortPosition(std.UShortPosition* position)
    {
        *(ushort**)position += 1;
        return position;
    }

    internal static unsafe int UShortPointerDistance(std.UShortIterator* iterator, std.UShortPosition* _Right)
    {
        return (int)(*(ushort**)iterator - *(ushort**)_Right);
    }

    internal static unsafe std.UIntPosition* IncrementUIntPosition(std.UIntPosition* position)
    {
        *(uint**)position += 1;
        return position;
    }

    internal static unsafe int UIntPointerDistance(std.UIntIterator* iterator, std.UIntPosition* _Right)
    {
        return (int)(*(uint**)iterator - *(uint**)_Right);
    }

    /// <summary>
    /// Record distance between two positions, in elements, computed the same way as
    /// RecordPointerDistance.
    /// </summary>
    internal static unsafe int RecordIteratorDistance(std.RecordPosition* position, std.RecordPosition* _Right)
    {
        return (int)((*(byte**)position - *(byte**)_Right) / StdStringSize);
    }

    internal static unsafe int UShortIteratorDistance(std.UShortPosition* position, std.UShortPosition* _Right)
    {
        return (int)(*(ushort**)position - *(ushort**)_Right);
    }

    internal static unsafe int UIntIteratorDistance(std.UIntPosition* position, std.UIntPosition* _Right)
    {
        return (int)(*(uint**)position - *(uint**)_Right);
    }

    /// <summary>
    /// Rotates only when both halves are non-empty. In every case it returns where the old first
    /// element ends up, which is _First plus the length of the tail.
    /// </summary>
    internal static unsafe std.StdString* RotateRecordsReturnEnd(std.StdString* _First, std.StdString* _Mid, std.StdString* _Last)
    {
        if (_First != _Mid && _Mid != _Last)
        {
            RotateRecords(_First, _Mid, _Last, null, null);
        }
        // Dividing and then multiplying by the stride rounds the byte gap down to whole records.
        // For 5 records with _Mid at index 2, the tail is 3 records and the result is _First + 72
        // bytes.
        return (std.StdString*)((byte*)_First + ((byte*)_Last - (byte*)_Mid) / StdStringSize * StdStringSize);
    }

    /// <summary>
    /// Passes both records to dok unchanged. AssignRecordFromRight does the same.
    /// </summary>
    internal static unsafe void AssignRecord(std.StdString* _Left, std.StdString* _Right)
    {
        dok(_Left, _Right);
    }

    /// <summary>
    /// Integer form of RotateRecordsReturnEnd. For 5 elements with _Mid at index 2, it returns
    /// _First + 3.
    /// </summary>
    internal static unsafe ushort* RotateUShortsReturnEnd(ushort* _First, ushort* _Mid, ushort* _Last)
    {
        if (_First != _Mid && _Mid != _Last)
        {
            RotateUShorts(_First, _Mid, _Last, null, null);
        }
        return _First + (_Last - _Mid);
    }

    internal static unsafe void SwapUShorts(ushort* _Left, ushort* _Right)
    {
        ushort value = *_Left;
        *_Left = *_Right;
        *_Right = value;
    }

    /// <summary>
    /// Same as RotateUShortsReturnEnd, for uint ranges.
    /// </summary>
    internal static unsafe uint* RotateUIntsReturnEnd(uint* _First, uint* _Mid, uint* _Last)
    {
        if (_First != _Mid && _Mid != _Last)
        {
            RotateUInts(_First, _Mid, _Last, null, null);
        }
        return _First + (_Last - _Mid);
    }

    internal static unsafe void SwapUInts(uint* _Left, uint* _Right)
    {
        uint value = *_Left;
        *_Left = *_Right;
        *_Right = value;
    }

    /// <summary>
    /// Forwards the cursors, destination and allocator to bef with a default nonscalar tag, and
    /// returns whatever bef returns.
    /// </summary>
    internal static unsafe std.StdString* CopyRecordRange(std.RecordCursor _First, std.RecordCursor _Last, std.StdString* _Dest, std.RecordRangeAllocator* _Al)
    {
        return bef(_First, _Last, _Dest, _Al, default(std._Nonscalar_ptr_iterator_tag));
    }

    internal static unsafe std.random_access_iterator_tag* IdentityRecordIteratorRef(std.random_access_iterator_tag* tag, std.StdString** pointer)
    {
        return tag;
    }

    /// <summary>
    /// Element count between two record pointers: the byte gap divided by the stride.
    /// </summary>
    internal static unsafe int RecordRangeLength(std.StdString* _First, std.StdString* _Last)
    {
        return (int)(((byte*)_Last - (byte*)_First) / StdStringSize);
    }

    /// <summary>
    /// Moves the pointed-to record pointer by _Off records; a negative _Off moves it backwards.
    /// </summary>
    internal static unsafe void AdvanceRecordRef(std.StdString** _Where, int _Off)
    {
        *_Where = (std.StdString*)((byte*)*_Where + _Off * StdStringSize);
    }

    internal static unsafe void AssignRecordFromRight(std.StdString* _Left, std.StdString* _Right)
    {
        dok(_Left, _Right);
    }

    /// <summary>
    /// Forwards to bek with a default nonscalar tag, in the same pattern as CopyRecordRange.
    /// </summary>
    internal static unsafe ushort* CopyUShortRangeTo(std.UShortCursor _First, std.UShortCursor _Last, ushort* _Dest, std.UShortRangeAllocator* _Al)
    {
        return bek(_First, _Last, _Dest, _Al, default(std._Nonscalar_ptr_iterator_tag));
    }

    internal static unsafe std.random_access_iterator_tag* IdentityUShortIteratorRef(std.random_access_iterator_tag* tag, ushort** pointer)
    {
        return tag;
    }

    internal static unsafe int UShortRangeLength(ushort* _First, ushort* _Last)
    {
        return (int)(_Last - _First);
    }

    internal static unsafe void AdvanceUShortRef(ushort** _Where, int _Off)
    {
        *_Where += _Off;
    }

    internal static unsafe void SwapUShortValues(ushort* _Left, ushort* _Right)
    {
        ushort value = *_Left;
        *_Left = *_Right;
        *_Right = value;
    }

    /// <summary>
    /// Forwards to beq with a default nonscalar tag, in the same pattern as CopyRecordRange.
    /// </summary>
    internal static unsafe uint* CopyUIntRangeTo(std.UIntCursor _First, std.UIntCursor _Last, uint* _Dest, std.UIntRangeAllocator* _Al)
    {
        return beq(_First, _Last, _Dest, _Al, default(std._Nonscalar_ptr_iterator_tag));
    }

    internal static unsafe std.random_access_iterator_tag* IdentityUIntIteratorRef(std.random_access_iterator_tag* tag, uint** pointer)
    {
        return tag;
    }

    internal static unsafe int UIntRangeLength(uint* _First, uint* _Last)
    {
        return (int)(_Last - _First);
    }

    internal static unsafe void AdvanceUIntRef(uint** _Where, int _Off)
    {
        *_Where += _Off;
    }

    internal static unsafe void SwapUIntValues(uint* _Left, uint* _Right)
    {
        uint value = *_Left;
        *_Left = *_Right;
        *_Right = value;
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag MakeRecordCursorNonscalarTag(std.RecordCursor* cursor, std.StdString** pointer)
    {
        return default(std._Nonscalar_ptr_iterator_tag);
    }

    /// <summary>
    /// Adds the record count between the two pointers to *_Off rather than overwriting it, so a
    /// 48-byte range raises the current value by 2.
    /// </summary>
    internal static unsafe void AccumulateRecordDistance(std.StdString* _First, std.StdString* _Last, int* _Off, std.random_access_iterator_tag tag)
    {
        *_Off = (int)(*_Off + ((byte*)_Last - (byte*)_First) / StdStringSize);
    }

    internal static unsafe void AdvanceRecordIteratorRef(std.StdString** _Where, int _Off, std.random_access_iterator_tag tag)
    {
        *_Where = (std.StdString*)((byte*)*_Where + _Off * StdStringSize);
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag MakeUShortCursorNonscalarTag(std.UShortCursor* cursor, ushort** pointer)
    {
        return default(std._Nonscalar_ptr_iterator_tag);
    }

    /// <summary>
    /// Adds the ushort element count to *_Off, keeping any earlier total.
    /// </summary>
    internal static unsafe void AccumulateUShortDistance(ushort* _First, ushort* _Last, int* _Off, std.random_access_iterator_tag tag)
    {
        *_Off = (int)(*_Off + (_Last - _First));
    }

    internal static unsafe void AdvanceUShortIteratorRef(ushort** _Where, int _Off, std.random_access_iterator_tag tag)
    {
        *_Where += _Off;
    }

    internal static unsafe ushort* IdentityUShortPointer(ushort* _Arg)
    {
        return _Arg;
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag MakeUIntCursorNonscalarTag(std.UIntCursor* cursor, uint** pointer)
    {
        return default(std._Nonscalar_ptr_iterator_tag);
    }

    /// <summary>
    /// Adds the uint element count to *_Off, keeping any earlier total.
    /// </summary>
    internal static unsafe void AccumulateUIntDistance(uint* _First, uint* _Last, int* _Off, std.random_access_iterator_tag tag)
    {
        *_Off = (int)(*_Off + (_Last - _First));
    }

    internal static unsafe void AdvanceUIntIteratorRef(uint** _Where, int _Off, std.random_access_iterator_tag tag)
    {
        *_Where += _Off;
    }

    internal static unsafe uint* IdentityUIntPointer(uint* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Cursors share the first-field pointer layout, so reading and incrementing them works exactly
    /// like iterators and positions.
    /// </summary>
    internal static unsafe std.StdString* ReadRecordCursorPointer(std.RecordCursor* cursor)
    {
        return *(std.StdString**)cursor;
    }

    /// <summary>
    /// Advances the cursor by one 24-byte record in place and returns it for chaining.
    /// </summary>
    internal static unsafe std.RecordCursor* IncrementRecordCursor(std.RecordCursor* cursor)
    {
        *(byte**)cursor += StdStringSize;
        return cursor;
    }

    internal static unsafe ushort* ReadUShortCursorPointer(std.UShortCursor* cursor)
    {
        return *(ushort**)cursor;
    }

    internal static unsafe std.UShortCursor* IncrementUShortCursor(std.UShortCursor* cursor)
    {
        *(ushort**)cursor += 1;
        return cursor;
    }

    internal static unsafe uint* ReadUIntCursorPointer(std.UIntCursor* cursor)
    {
        return *(uint**)cursor;
    }

    internal static unsafe std.UIntCursor* IncrementUIntCursor(std.UIntCursor* cursor)
    {
        *(uint**)cursor += 1;
        return cursor;
    }

    internal static unsafe std.RecordIterator* IncrementRecordIterator(std.RecordIterator* iterator)
    {
        *(byte**)iterator += StdStringSize;
        return iterator;
    }

    internal static unsafe std.UShortIterator* IncrementUShortIterator(std.UShortIterator* iterator)
    {
        *(ushort**)iterator += 1;
        return iterator;
    }

    internal static unsafe std.UIntIterator* IncrementUIntIterator(std.UIntIterator* iterator)
    {
        *(uint**)iterator += 1;
        return iterator;
    }

    /// <summary>
    /// Returns the object as an OmneoDanteNode, or null when the cast throws InvalidCastException.
    /// A null argument also yields null, because casting null to a reference type succeeds.
    /// </summary>
    internal static Ixdalin.Omneo.HostInterface.Interfaces.OmneoDanteNode TryCastToDanteNode(object objectToConvert)
    {
        Ixdalin.Omneo.HostInterface.Interfaces.OmneoDanteNode node = null;
        try
        {
            node = (Ixdalin.Omneo.HostInterface.Interfaces.OmneoDanteNode)objectToConvert;
        }
        catch (InvalidCastException)
        {
        }
        return node;
    }

    /// <summary>
    /// Native callback entry point. The GCHandle holder sits 4 bytes into the native handler
    /// object, and GetEventHandler turns it into the managed handler. That handler receives the
    /// flow id and the four native list pointers unchanged. Every Invoke method below uses the same
    /// offset, so StoreEventHandler must have filled that holder first.
    /// </summary>
    internal static unsafe void InvokeManualTxFlowCreated(NativeOmneoDanteNodeEventHandler* handler, ushort flowId, std.IpAddressList* destinationIpAddresses, std.PortList* destinationPorts, std.PortList* nrChannelsPerSlot, std.PortList* channels)
    {
        GetEventHandler((HandleHolder*)((byte*)handler + 4)).InternalOnManualTxFlowCreated(flowId, destinationIpAddresses, destinationPorts, nrChannelsPerSlot, channels);
    }

    internal static unsafe void InvokeManualRxFlowCreated(NativeOmneoDanteNodeEventHandler* handler, ushort flowId, std.IpAddressList* destinationIpAddresses, std.PortList* destinationPorts, std.PortList* nrChannelsPerSlot, std.PortList* channels)
    {
        GetEventHandler((HandleHolder*)((byte*)handler + 4)).InternalOnManualRxFlowCreated(flowId, destinationIpAddresses, destinationPorts, nrChannelsPerSlot, channels);
    }

    /// <summary>
    /// Forwards only the flow id, through the same holder lookup.
    /// </summary>
    internal static unsafe void InvokeManualFlowDeleted(NativeOmneoDanteNodeEventHandler* handler, ushort flowId)
    {
        GetEventHandler((HandleHolder*)((byte*)handler + 4)).InternalOnManualFlowDeleted(flowId);
    }

    /// <summary>
    /// The native label pointer is passed through unchanged to the managed handler.
    /// </summary>
    internal static unsafe void InvokeSubscriptionAdded(NativeOmneoDanteNodeEventHandler* handler, ushort receiveChannel, std.StdString* label)
    {
        GetEventHandler((HandleHolder*)((byte*)handler + 4)).InternalOnSubscriptionAdded(receiveChannel, label);
    }

    internal static unsafe void InvokeSubscriptionDeleted(NativeOmneoDanteNodeEventHandler* handler, ushort receiveChannel)
    {
        GetEventHandler((HandleHolder*)((byte*)handler + 4)).InternalOnSubscriptionDeleted(receiveChannel);
    }

    internal static unsafe void InvokeReceiveStatusChanged(NativeOmneoDanteNodeEventHandler* handler, ushort receiveChannel, ReceiverStatus status)
    {
        GetEventHandler((HandleHolder*)((byte*)handler + 4)).InternalOnReceiveStatusChanged(receiveChannel, status);
    }

    internal static unsafe void InvokeRxLatencyChanged(NativeOmneoDanteNodeEventHandler* handler, uint currentRxLatency)
    {
        GetEventHandler((HandleHolder*)((byte*)handler + 4)).InternalOnRxLatencyChanged(currentRxLatency);
    }

    /// <summary>
    /// Event with no arguments beyond the handler itself.
    /// </summary>
    internal static unsafe void InvokeConnectionLost(NativeOmneoDanteNodeEventHandler* handler)
    {
        GetEventHandler((HandleHolder*)((byte*)handler + 4)).InternalOnConnectionLost();
    }

    /// <summary>
    /// Allocates a GCHandle that keeps the managed handler reachable while native code holds only
    /// its raw value, and writes that value into the holder's first pointer slot. Each call
    /// allocates a fresh handle, so each StoreEventHandler needs one matching FreeEventHandler.
    /// </summary>
    internal static unsafe HandleHolder* StoreEventHandler(HandleHolder* holder, Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeEventHandler handler)
    {
        IntPtr handle = GCHandle.ToIntPtr(GCHandle.Alloc(handler));
        *(void**)holder = handle.ToPointer();
        return holder;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void FreeEventHandler(HandleHolder* holder)
    {
        // Rebuilds the handle from the stored raw value and frees it, then nulls the slot so the
        // holder no longer refers to the released handle.
        GCHandle handle = GCHandle.FromIntPtr(new IntPtr(*(void**)holder));
        handle.Free();
        *(void**)holder = null;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe HandleHolder* SetHandleTarget(HandleHolder* holder, Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeEventHandler handler)
    {
        // Retargets the existing handle to another handler instead of allocating a new one, so the
        // raw value seen by native code stays the same. The holder must already hold a handle from
        // StoreEventHandler.
        GCHandle handle = GCHandle.FromIntPtr(new IntPtr(*(void**)holder));
        handle.Target = handler;
        return holder;
    }

    [SecuritySafeCritical]
    internal static unsafe Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeEventHandler GetEventHandler(HandleHolder* holder)
    {
        // Recovers the handle from the raw slot value and casts its target. A target of another
        // type makes the cast throw, while a null target comes back as null.
        GCHandle handle = GCHandle.FromIntPtr(new IntPtr(*(void**)holder));
        return (Ixdalin.Omneo.HostInterface.Events.OmneoDanteNodeEventHandler)handle.Target;
    }

    /// <summary>
    /// Zeroes the three pointer slots at the start of the container. Only the slots are written;
    /// nothing is released through them.
    /// </summary>
    internal static unsafe void ResetContainer(std.Container* container)
    {
        void** fields = (void**)container;
        fields[0] = null;
        fields[1] = null;
        fields[2] = null;
    }

    /// <summary>
    /// Copies the device as three string-sized fields at offsets 0, 24 and 48, each through
    /// CopyAiPair, and returns target for chaining.
    /// </summary>
    internal static unsafe ArniRedundantUnicastDevice* AssignRedundantDevice(ArniRedundantUnicastDevice* target, ArniRedundantUnicastDevice* source)
    {
        CopyAiPair((std.StdString*)target, (std.StdString*)source);
        CopyAiPair((std.StdString*)((byte*)target + StdStringSize), (std.StdString*)((byte*)source + StdStringSize));
        CopyAiPair((std.StdString*)((byte*)target + 2 * StdStringSize), (std.StdString*)((byte*)source + 2 * StdStringSize));
        return target;
    }

    /// <summary>
    /// Like AssignRedundantDevice, but with two fields at offsets 0 and 24.
    /// </summary>
    internal static unsafe SubdomainItem* AssignSubdomainItem(SubdomainItem* target, SubdomainItem* source)
    {
        CopyAiPair((std.StdString*)target, (std.StdString*)source);
        CopyAiPair((std.StdString*)((byte*)target + StdStringSize), (std.StdString*)((byte*)source + StdStringSize));
        return target;
    }

    /// <summary>
    /// Same three-slot zeroing as ResetContainer, applied to a buffer.
    /// </summary>
    internal static unsafe void ResetBuffer(std.Buffer* buffer)
    {
        void** fields = (void**)buffer;
        fields[0] = null;
        fields[1] = null;
        fields[2] = null;
    }

    /// <summary>
    /// Reports unavailable in every case without reading the pointer. The result is marshalled as a
    /// one-byte bool.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsDiagnosticsAvailable(IOmneoDiagnostics* diagnostics)
    {
        return false;
    }

    /// <summary>
    /// Clears the 24-byte layout that InitRstpPortState fills: the one-byte flag at offset 0 and
    /// the five 4-byte fields at offsets 4 to 20. Bytes 1 to 3 are not written, and State and Role
    /// become the enum value 0.
    /// </summary>
    internal static unsafe RstpPortStateInformation* ResetRstpPortState(RstpPortStateInformation* information)
    {
        byte* fields = (byte*)information;
        *fields = 0;
        *(uint*)(fields + 4) = 0u;
        *(uint*)(fields + 8) = 0u;
        *(uint*)(fields + 12) = 0u;
        *(uint*)(fields + 16) = 0u;
        *(uint*)(fields + 20) = 0u;
        return information;
    }

    /// <summary>
    /// Writes each argument at a fixed offset: LinkUp at 0, Priority at 4, State at 8, PortPathCost
    /// at 12, Role at 16 and SecsSinceLastChange at 20. These are the same offsets
    /// ResetRstpPortState clears.
    /// </summary>
    internal static unsafe RstpPortStateInformation* InitRstpPortState(RstpPortStateInformation* information, [MarshalAs(UnmanagedType.U1)] bool LinkUp, uint Priority, RstpPortState State, uint PortPathCost, RstpPortRole Role, uint SecsSinceLastChange)
    {
        byte* fields = (byte*)information;
        *(bool*)fields = LinkUp;
        *(uint*)(fields + 4) = Priority;
        *(RstpPortState*)(fields + 8) = State;
        *(uint*)(fields + 12) = PortPathCost;
        *(RstpPortRole*)(fields + 16) = Role;
        *(uint*)(fields + 20) = SecsSinceLastChange;
        return information;
    }

    internal static unsafe void ResetInlineBuffer(std.InlineBuffer* buffer)
    {
        void** fields = (void**)buffer;
        fields[0] = null;
        fields[1] = null;
        fields[2] = null;
    }

    /// <summary>
    /// Starts the vector empty by zeroing its three pointer slots. The allocator overload below
    /// does the same and never reads _Al.
    /// </summary>
    internal static unsafe std.ContainerVector* InitializeContainer(std.ContainerVector* vector)
    {
        void** fields = (void**)vector;
        fields[0] = null;
        fields[1] = null;
        fields[2] = null;
        return vector;
    }

    internal static unsafe std.ContainerVector* InitializeContainer(std.ContainerVector* vector, std.ContainerAllocator* _Al)
    {
        void** fields = (void**)vector;
        fields[0] = null;
        fields[1] = null;
        fields[2] = null;
        return vector;
    }

    /// <summary>
    /// Zeroes the slots before calling bjd, so bjd receives an empty vector together with _Count.
    /// </summary>
    internal static unsafe std.ContainerVector* InitializeContainer(std.ContainerVector* vector, uint _Count)
    {
        void** fields = (void**)vector;
        fields[0] = null;
        fields[1] = null;
        fields[2] = null;
        bjd(vector, _Count);
        return vector;
    }

    /// <summary>
    /// Zeroes the slots, then passes the count and value to bih. The next overload takes the same
    /// path and ignores _Al.
    /// </summary>
    internal static unsafe std.ContainerVector* InitializeContainer(std.ContainerVector* vector, uint _Count, ArniRedundantUnicastDevice* _Val)
    {
        void** fields = (void**)vector;
        fields[0] = null;
        fields[1] = null;
        fields[2] = null;
        bih(vector, _Count, _Val);
        return vector;
    }

    internal static unsafe std.ContainerVector* InitializeContainer(std.ContainerVector* vector, uint _Count, ArniRedundantUnicastDevice* _Val, std.ContainerAllocator* _Al)
    {
        void** fields = (void**)vector;
        fields[0] = null;
        fields[1] = null;
        fields[2] = null;
        bih(vector, _Count, _Val);
        return vector;
    }

    /// <summary>
    /// Fills the new vector through MoveFromContainer, so _Right's three pointers are handed over
    /// and _Right is left empty rather than duplicated. The allocator variant below behaves the
    /// same.
    /// </summary>
    internal static unsafe std.ContainerVector* CopyConstructContainer(std.ContainerVector* vector, std.ContainerVector* _Right)
    {
        void** fields = (void**)vector;
        fields[0] = null;
        fields[1] = null;
        fields[2] = null;
        MoveFromContainer(vector, _Right);
        return vector;
    }

    internal static unsafe std.ContainerVector* CopyConstructContainerAlloc(std.ContainerVector* vector, std.ContainerVector* _Right, std.ContainerAllocator* _Al)
    {
        void** fields = (void**)vector;
        fields[0] = null;
        fields[1] = null;
        fields[2] = null;
        MoveFromContainer(vector, _Right);
        return vector;
    }

    /// <summary>
    /// The self-assignment check matters: moving a vector into itself would copy its slots onto
    /// themselves and then null them, losing the contents. Otherwise bjz runs on the target before
    /// _Right's slots overwrite it.
    /// </summary>
    internal static unsafe std.ContainerVector* AssignContainer(std.ContainerVector* vector, std.ContainerVector* _Right)
    {
        if (vector != _Right)
        {
            bjz(vector);
            MoveFromContainer(vector, _Right);
        }
        return vector;
    }

    /// <summary>
    /// Calls dof on the two container bases first, then copies all three slots before nulling the
    /// source, because nulling first would lose the pointers. Afterwards the source is empty and
    /// the target holds what the source held.
    /// </summary>
    internal static unsafe void MoveFromContainer(std.ContainerVector* vector, std.ContainerVector* _Right)
    {
        dof((std._Container_base0*)vector, (std._Container_base0*)_Right);
        void** target = (void**)vector;
        void** source = (void**)_Right;
        target[0] = source[0];
        target[1] = source[1];
        target[2] = source[2];
        source[0] = null;
        source[1] = null;
        source[2] = null;
    }
}
