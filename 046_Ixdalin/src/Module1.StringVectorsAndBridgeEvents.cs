/*
 * Manages vectors of OcaString values as three 32-bit words: word 0 is the start address, word 1
 * is the end of the elements, and word 2 is read against word 1 to decide whether work is needed.
 * Elements are walked with a 32-byte stride. Pointer-range helpers copy, fill, search, compare and
 * rotate these elements, and each element-level operation goes through CopyString, StringsEqual or
 * ffk. Single-word iterator wrappers hold one address and move it in element steps. A GCHandle
 * stored at byte 92 of a native bridge event handler routes its callbacks to a managed
 * OmneoNetworkSignalChannelBridgeEventHandler. A parallel group of three-word initialisers does
 * the same setup for std.xu.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using Ixdalin.Omneo.Events;

internal partial class Module1
{
    /// <summary>
    /// Native entry used by MoveFrom and SwapWith before any words move, so the container-base part
    /// is handed over first.
    /// </summary>
    [DllImport("", EntryPoint = "", CallingConvention = CallingConvention.ThisCall,  SetLastError = true), MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void TransferContainerBase(std._Container_base0* target, std._Container_base0* source);
    
    /// <summary>
    /// Native element copy through which every copy and fill loop here writes one OcaString; the
    /// loops use its target argument as the destination.
    /// </summary>
    [DllImport("", EntryPoint = "", CallingConvention = CallingConvention.ThisCall,  SetLastError = true), MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    internal static extern unsafe OcaString* CopyString(OcaString* target, OcaString* source);
    
    /// <summary>
    /// Native equality test, marshalled as a one-byte bool, that drives FindFirstMatch,
    /// FindFirstMatchAlt and ContainsRange.
    /// </summary>
    [DllImport("", EntryPoint = "", CallingConvention = CallingConvention.ThisCall,  SetLastError = true), MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern unsafe bool StringsEqual(OcaString* left, OcaString* right);
    
    /// <summary>
    /// Zeroes all three words before calling ezi, so ezi always starts from an empty vector and
    /// never reads whatever bytes self held before.
    /// </summary>
    internal static unsafe std.dz* InitFilled(std.dz* self, uint _Count, OcaString* _Val)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
        ezi(self, _Count, _Val);
        return self;
    }
    
    /// <summary>
    /// Same sequence as InitFilled; _Al is accepted only to match the signature.
    /// </summary>
    internal static unsafe std.dz* InitFilledAlloc(std.dz* self, uint _Count, OcaString* _Val, std.ej* _Al)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
        ezi(self, _Count, _Val);
        return self;
    }

    /// <summary>
    /// Starts from three zero words and then hands over through MoveFrom, so _Right ends up with
    /// zeroed words and self holds its former addresses.
    /// </summary>
    internal static unsafe std.dz* InitCopy(std.dz* self, std.dz* _Right)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
        MoveFrom(self, _Right);
        return self;
    }
    
    internal static unsafe std.dz* InitCopyAlloc(std.dz* self, std.dz* _Right, std.ej* _Al)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
        MoveFrom(self, _Right);
        return self;
    }

    /// <summary>
    /// Replaces self's contents with _Right's, passing self's old words to bjp before they are
    /// overwritten.
    /// </summary>
    internal static unsafe std.dz* AssignFrom(std.dz* self, std.dz* _Right)
    {
        // Needed for self-assignment: MoveFrom(self, self) would copy the words onto themselves
        // and then zero them, leaving self empty.
        if (self != _Right)
        {
            bjp(self);
            MoveFrom(self, _Right);
        }
        return self;
    }

    /// <summary>
    /// Takes over _Right's three words and then clears them, so afterwards only self refers to the
    /// buffer and _Right reads as empty through IsEmpty.
    /// </summary>
    internal static unsafe void MoveFrom(std.dz* self, std.dz* _Right)
    {
        // Runs before the words move so the container-base part is transferred while both objects
        // still hold their original addresses.
        TransferContainerBase((std._Container_base0*)self, (std._Container_base0*)_Right);
        *((int*)self + 0) = *((int*)_Right + 0);
        *((int*)self + 4 / 4) = *((int*)_Right + 4 / 4);
        *((int*)self + 8 / 4) = *((int*)_Right + 8 / 4);
        *((int*)_Right + 0) = 0;
        *((int*)_Right + 4 / 4) = 0;
        *((int*)_Right + 8 / 4) = 0;
    }

    internal static unsafe std.vm* InsertValue(std.dz* self, std.vm* result, 
        std.ea _Where, OcaString* _Val)
    {
        // Passes its own result pointer to fcl, which fills it in; the method just returns that
        // pointer.
        fcl(self, result, _Where, _Val);
        return result;
    }

    internal static unsafe uint HasElements(std.dz* self)
    {
        // Subtracts word 1 from word 2 and returns 1 when they differ, 0 when they match; word 0
        // is not read. For example, words 1 and 2 both holding 0x2040 give 0.
        return (uint)((*((int*)self + 8 / 4) - *((int*)self + 4 / 4) == 0) ? 0 : 1);
    }
    
    /// <summary>
    /// Writes the start address into the caller-supplied iterator and returns the same pointer so
    /// calls can be chained.
    /// </summary>
    internal static unsafe std.vm* GetBegin(std.dz* self, std.vm* result)
    {
        *(int*)result = *(int*)self;
        return result;
    }
    
    /// <summary>
    /// Puts word 1, the end address, into the result, giving the one-past-last position used by the
    /// range loops.
    /// </summary>
    internal static unsafe std.vm* GetEnd(std.dz* self, std.vm* result)
    {
        *(int*)result = *((int*)self + 4 / 4);
        return result;
    }
    
    internal static unsafe std.ea* GetBeginPointer(std.dz* self, std.ea* result)
    {
        *(int*)result = *(int*)self;
        return result;
    }
    
    internal static unsafe std.ea* GetEndPointer(std.dz* self, std.ea* result)
    {
        *(int*)result = *((int*)self + 4 / 4);
        return result;
    }

    /// <summary>
    /// Acts only when word 2 differs from word 1; it then either passes self to bjp or passes the
    /// element count to bkx.
    /// </summary>
    internal static unsafe void ReleaseUnused(std.dz* self)
    {
        // The end address is read once and reused both for the comparison with word 2 and for the
        // count passed to bkx.
        uint last = (uint)*((int*)self + 4 / 4);
        if (*((int*)self + 8 / 4) != (int)last)
        {
            uint first = (uint)*(int*)self;
            // When there are no elements, the whole vector goes to bjp instead of asking bkx for a
            // count of zero.
            if (first == last)
            {
                bjp(self);
            }
            else
            {
                // The byte span is shifted right by 5 to turn it into a count of 32-byte elements,
                // so a span of 160 bytes passes 5.
                bkx(self, (uint)((int)(last - first) >> 5));
            }
        }
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEmpty(std.dz* self)
    {
        // Empty exactly when the start and end addresses match; zero-initialised vectors and
        // vectors cleared by MoveFrom both satisfy this.
        return *(int*)self == *((int*)self + 4 / 4);
    }
    
    internal static unsafe std.ej* GetAllocator(std.dz* self, std.ej* result)
    {
        return result;
    }
    
    /// <summary>
    /// Indexes without a bounds check: _Pos 3 with a start of 0x1000 gives 0x1000 + 96 = 0x1060.
    /// </summary>
    internal static unsafe OcaString* GetAt(std.dz* self, uint _Pos)
    {
        return (OcaString*)((int)(_Pos * 32u) + *(int*)self);
    }
    
    /// <summary>
    /// This and the next three getters all return word 0 unchanged, so they return null for a
    /// vector that has never been filled.
    /// </summary>
    internal static unsafe OcaString* GetFirstPointer(std.dz* self)
    {
        return (OcaString*)*(int*)self;
    }
    
    internal static unsafe OcaString* GetDataPointer(std.dz* self)
    {
        return (OcaString*)*(int*)self;
    }
    
    internal static unsafe OcaString* GetBufferPointer(std.dz* self)
    {
        return (OcaString*)*(int*)self;
    }

    internal static unsafe OcaString* GetStartPointer(std.dz* self)
    {
        return (OcaString*)*(int*)self;
    }

    internal static unsafe void AssignFill(std.dz* self, uint _Count, OcaString* _Val)
    {
        // Forwards directly to faj; any existing contents are handled inside faj.
        faj(self, _Count, _Val);
    }

    internal static unsafe std.vm* InsertOne(std.dz* self, std.vm* result, 
        std.ea _Where, OcaString* _Val)
    {
        // Single-element insert, expressed as fal with a count of 1 so it shares the counted path
        // of InsertCountValue.
        fal(self, result, _Where, 1u, _Val);
        return result;
    }

    internal static unsafe std.vm* InsertCountValue(std.dz* self, std.vm* result, 
        std.ea _Where, uint _Count, OcaString* _Val)
    {
        fal(self, result, _Where, _Count, _Val);
        return result;
    }
    
    /// <summary>
    /// Exchanges the three words one at a time through a temporary, after the container-base parts
    /// have been handed over.
    /// </summary>
    internal static unsafe void SwapWith(std.dz* self, std.dz* _Right)
    {
        // Skipped when both pointers are the same, since swapping a vector with itself needs no
        // work.
        if (self != _Right)
        {
            TransferContainerBase((std._Container_base0*)self, (std._Container_base0*)_Right);
            int temp = *(int*)self;
            *(int*)self = *(int*)_Right;
            *(int*)_Right = temp;
            temp = *((int*)self + 4 / 4);
            *((int*)self + 4 / 4) = *((int*)_Right + 4 / 4);
            *((int*)_Right + 4 / 4) = temp;
            temp = *((int*)self + 8 / 4);
            *((int*)self + 8 / 4) = *((int*)_Right + 8 / 4);
            *((int*)_Right + 8 / 4) = temp;
        }
    }

    /// <summary>
    /// Both allocator helpers have empty bodies: the copy and reset leave their arguments
    /// unchanged.
    /// </summary>
    internal static unsafe void ResetAllocator(std.ek* self, std.StringAllocator* other)
    {
    }

    internal static unsafe void CopyAllocator(std.ek* self, std.ek* other)
    {
    }
    
    /// <summary>
    /// Reads the start address from byte 4 of self and steps position elements of 32 bytes;
    /// position 2 lands 64 bytes past the start.
    /// </summary>
    internal static unsafe OcaString* GetNodeAt(e* self, ushort position)
    {
        return (OcaString*)(position * 32 + *((int*)self + 4 / 4));
    }
    
    internal static unsafe void AppendNode(e* self, OcaString* element)
    {
        // The index passed to far is the current element count, computed from the words at bytes 8
        // and 4 of self and cast to ushort, so counts above 65535 wrap.
        far(self, (ushort)(*((int*)self + 8 / 4) - *((int*)self + 4 / 4) >> 5), element);   
    }
    
    internal static unsafe void ClearNodes(e* self)
    {
        // Treats the bytes from offset 4 of self as a std.dz and passes them to bij.
        bij((std.dz*)((byte*)self + 4));
    }

    internal static unsafe e* AssignNodes(e* self, e* source)
    {
        // Skips hhl when assigning an object to itself, so source and destination are never the
        // same vector.
        if (self != source)
        {
            hhl((std.dz*)((byte*)self + 4), (std.dz*)((byte*)source + 4));
        }
        return self;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool NodesEqual(e* self, e* rhs)
    {
        // Compares the std.dz parts at byte 4 of each object; NodesNotEqual below returns the
        // negation of the same fda call.
        return fda((std.dz*)((byte*)self + 4), (std.dz*)((byte*)rhs + 4));   
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool NodesNotEqual(e* self, e* rhs)
    {
        return !fda((std.dz*)((byte*)self + 4), (std.dz*)((byte*)rhs + 4));
    }
    
    /// <summary>
    /// Returns self unchanged; no state is copied from other.
    /// </summary>
    [SpecialName]
    internal static unsafe std.ej* CopyAllocatorFrom(std.ej* self, std.ej* other)
    {
        return self;
    }

    internal static unsafe std.StringAllocator* GetAllocatorRef(std.StringAllocator* self, std.StringAllocator* result)
    {
        return result;
    }
    
    /// <summary>
    /// Reads the single address stored in the iterator and returns it as an OcaPort pointer.
    /// </summary>
    internal static unsafe OcaPort* GetPortPointer(std.vn* self)
    {
        return (OcaPort*)*(int*)self;
    }
    
    /// <summary>
    /// Moves the stored address forward 52 bytes per call, so port iterators step with a stride
    /// that differs from the 32 bytes used for strings.
    /// </summary>
    internal static unsafe std.vn* AdvancePort(std.vn* self)
    {
        *(int*)self = *(int*)self + 52;
        return self;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool PortsNotEqual(std.vn* self, std.vn* _Right)
    {
        // Iterators are compared only by their stored address.
        return *(int*)self != *(int*)_Right;
    }
    
    /// <summary>
    /// Stores only _Parg; _Pvector is not recorded, so the iterator carries no link back to its
    /// vector.
    /// </summary>
    internal static unsafe std.vm* SetIterator(std.vm* self, OcaString* _Parg, 
        std._Container_base0* _Pvector)
    {
        *(int*)self = (int)_Parg;
        return self;
    }

    internal static unsafe OcaString* GetIteratorValue(std.vm* self)
    {
        return (OcaString*)*(int*)self;
    }

    internal static unsafe std.StringAllocator* ConvertAllocator(std.StringAllocator* self, std.ej* _Right)
    {
        return self;
    }
    
    internal static unsafe std.ej* GetAllocatorCopy(std.ej* self, std.ej* _Al)
    {
        return self;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool PortsEqual(std.vn* self, std.vn* _Right)
    {
        return *(int*)self == *(int*)_Right;
    }
    
    /// <summary>
    /// Negative multiplier: an _Off of 2 moves the address back 64 bytes, and a negative _Off moves
    /// it forward.
    /// </summary>
    internal static unsafe std.ea* StepBackward(std.ea* self, int _Off)
    {
        *(int*)self = *(int*)self + _Off * -32;
        return self;
    }
    
    /// <summary>
    /// Adds _Off times 32 bytes, so _Off 3 moves the stored address forward 96 bytes.
    /// </summary>
    internal static unsafe std.vm* StepForwardIter(std.vm* self, int _Off)
    {
        *(int*)self = *(int*)self + _Off * 32;
        return self;
    }

    internal static unsafe std.vm* StepBackwardIter(std.vm* self, int _Off)
    {
        *(int*)self = *(int*)self + _Off * -32;
        return self;
    }
    
    /// <summary>
    /// The following alias, conversion and assignment helpers return one of their own pointer
    /// arguments and read or write nothing else.
    /// </summary>
    internal static unsafe std.vy* GetRangeRef(std.vy* self, std.vy* result)
    {
        return result;
    }
    
    internal static unsafe std.ej* GetAllocatorAlias(std.ej* self, std.ej* result)
    {
        return result;
    }

    internal static unsafe void NoOpPortCopy(std.vn* self, std.vn* other)
    {
    }

    internal static unsafe std.ea* StepForward(std.ea* self, int _Off)
    {
        *(int*)self = *(int*)self + _Off * 32;
        return self;
    }
    
    internal static unsafe std.vy* ConvertRange(std.vy* self, std.wj* _Right)
    {
        return self;
    }
    
    internal static unsafe std.wj* GetWrapperAlias(std.wj* self, std.wj* _Al)
    {
        return self;
    }
    
    internal static unsafe std.wj* GetWrapperRef(std.wj* self, std.wj* result)
    {
        return result;
    }
    
    [SpecialName]
    internal static unsafe std.wj* AssignWrapper(std.wj* self, std.wj* other)
    {
        return self;
    }
    
    internal static unsafe std.dz* GetContainerRef(std.dz* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Always reports false, whatever pointers are passed.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool AllocatorsEqual(std.StringAllocator* _Left, std.StringAllocator* _Right)
    {
        return false;
    }

    internal static unsafe OcaString* ForwardString(OcaString* _Val)
    {
        return _Val;
    }
    
    internal static unsafe OcaString* IdentityString(OcaString* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Forward copy of [_First, _Last) into _Dest; returns the address just past the last written
    /// element, so three elements from 0x1000 to 0x2000 return 0x2060.
    /// </summary>
    internal static unsafe OcaString* CopyRange(OcaString* _First, OcaString* _Last, OcaString* _Dest)
    {
        OcaString* _Ptr;
        OcaString* _UDest = _Dest;
        // Stops on exact address equality, so _Last must be _First plus a whole number of 32-byte
        // steps or the loop does not end at _Last.
        for (_Ptr = _First; _Ptr != _Last; _Ptr = (OcaString*)((byte*)_Ptr + 32))
        {
            CopyString(_UDest, _Ptr);
            _UDest = (OcaString*)((byte*)_UDest + 32);
        }
        return _UDest;
    }
    
    /// <summary>
    /// Builds an iterator-tag value only to pass along to fdt together with the count and
    /// allocator.
    /// </summary>
    internal static unsafe void ConstructRange(OcaString* _First, uint _Count, std.StringAllocator* _Al)
    {
        std._Nonscalar_ptr_iterator_tag _Ptr;
        _Ptr = new std._Nonscalar_ptr_iterator_tag();
        fdt(_First, _Count, _Al, 0, _Ptr);
    }

    /// <summary>
    /// Same loop as CopyRange; when the ranges overlap, the destination must start before the
    /// source so that no source element is overwritten before it is read.
    /// </summary>
    internal static unsafe OcaString* CopyRangeForward(OcaString* _First, OcaString* _Last, OcaString* _Dest)
    {
        OcaString* _Ptr;
        OcaString* _UDest = _Dest;
        for (_Ptr = _First; _Ptr != _Last; _Ptr = (OcaString*)((byte*)_Ptr + 32))
        {
            CopyString(_UDest, _Ptr);
            _UDest = (OcaString*)((byte*)_UDest + 32);
        }
        return _UDest;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool AllocatorsAlwaysEqual(std.StringAllocator* _Left, std.StringAllocator* _Right)
    {
        return true;
    }
    
    /// <summary>
    /// Exchanges the two stored pointers only; no OcaString contents move.
    /// </summary>
    internal static unsafe void SwapStrings(OcaString** _Left, OcaString** _Right)
    {
        OcaString* _Tmp = *_Left;
        *_Left = *_Right;
        *_Right = _Tmp;
    }

    internal static unsafe std.dz* ForwardContainer(std.dz* _Arg)
    {
        return _Arg;
    }
    
    /// <summary>
    /// Writes *_Val into every slot of [_First, _Last) through CopyString; an empty range writes
    /// nothing.
    /// </summary>
    internal static unsafe void FillRangeValue(OcaString* _First, OcaString* _Last, OcaString* _Val)
    {
        OcaString* _Ptr = _First;
        for (; _Ptr != _Last; _Ptr = (OcaString*)((byte*)_Ptr + 32))
        {
            CopyString(_Ptr, _Val);
        }
    }

    /// <summary>
    /// Copies from the back: _Dest is the end of the destination, and both pointers step down
    /// before each copy. This order suits overlaps where the destination lies after the source.
    /// </summary>
    internal static unsafe OcaString* CopyRangeBackward(OcaString* _First, OcaString* _Last, OcaString* _Dest)
    {
        OcaString* _Ptr;
        OcaString* _UDest = _Dest;
        for (_Ptr = _Last; _Ptr != _First; )
        {
            _Ptr = (OcaString*)((byte*)_Ptr - 32);
            _UDest = (OcaString*)((byte*)_UDest - 32);
            CopyString(_UDest, _Ptr);
        }
        // Returns the start of the written block, which is _Dest minus 32 bytes per copied
        // element.
        return _UDest;
    }

    /// <summary>
    /// Passes the count, value and allocator straight to fdy with a fresh iterator tag.
    /// </summary>
    internal static unsafe void FillCountValue(OcaString* _First, uint _Count, OcaString* _Pval, std.StringAllocator* _Al)
    {
        std._Nonscalar_ptr_iterator_tag _Ptr;
        _Ptr = new std._Nonscalar_ptr_iterator_tag();
        fdy(_First, _Count, _Pval, _Al, 0, _Ptr);
    }

    /// <summary>
    /// The ushort offset can only move forward, by up to 65535 elements.
    /// </summary>
    internal static unsafe void AdvanceIter(std.vm* _Where, ushort _Off)
    {
        *(int*)_Where = *(int*)_Where + _Off * 32;
    }

    /// <summary>
    /// Passes the iterator pair by value to fen with a tag; its return value is passed back
    /// unchanged.
    /// </summary>
    internal static unsafe OcaString* CopyRangeAlloc(std.ea _First, std.ea _Last, 
        OcaString* _Dest, std.StringAllocator* _Al)
    {
        std._Nonscalar_ptr_iterator_tag _Ptr;
        _Ptr = new std._Nonscalar_ptr_iterator_tag();
        return fen(_First, _Last, _Dest, _Al, _Ptr);
    }

    internal static unsafe std.random_access_iterator_tag* ForwardTag(std.random_access_iterator_tag* self, std.vm* iterator)
    {
        return self;
    }

    /// <summary>
    /// The category argument is ignored; the work goes to RotateElements with null tag pointers,
    /// which are never dereferenced there.
    /// </summary>
    internal static unsafe void RotateRange(OcaString* _First, OcaString* _Mid, OcaString* _Last, std.random_access_iterator_tag category)
    {
        RotateElements(_First, _Mid, _Last, null, null);
    }

    internal static unsafe void AdvanceIterInt(std.vm* _Where, int _Off)
    {
        *(int*)_Where = *(int*)_Where + _Off * 32;
    }

    /// <summary>
    /// Copies by advancing _First and _Dest together and returns the advanced _Dest; the tag only
    /// selects this overload.
    /// </summary>
    internal static unsafe OcaString* CopyRangeTagged(OcaString* _First, OcaString* _Last, OcaString* _Dest, std._Nonscalar_ptr_iterator_tag category)
    {
        for (; _First != _Last; _Dest = (OcaString*)((byte*)_Dest + 32), _First = (OcaString*)((byte*)_First + 32))
        {
            CopyString(_Dest, _First);
        }
        return _Dest;
    }

    /// <summary>
    /// Delegates to feu with a new tag value and returns its result.
    /// </summary>
    internal static unsafe OcaString* CopyRangeAllocTagged(OcaString* _First, OcaString* _Last, OcaString* _Dest, std.StringAllocator* _Al)
    {
        std._Nonscalar_ptr_iterator_tag _Ptr;
        _Ptr = new std._Nonscalar_ptr_iterator_tag();
        return feu(_First, _Last, _Dest, _Al, _Ptr);
    }

    internal static unsafe OcaString* CopyRangeForwardTagged(OcaString* _First, OcaString* _Last, OcaString* _Dest, std._Nonscalar_ptr_iterator_tag category)
    {
        for (; _First != _Last; _Dest = (OcaString*)((byte*)_Dest + 32), _First = (OcaString*)((byte*)_First + 32))
        {
            CopyString(_Dest, _First);
        }
        return _Dest;
    }
    
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqualAllocator(std.ej* left, std.ej* right)
    {
        return true;
    }

    internal static unsafe void SwapStringRefs(OcaString** _Left, OcaString** _Right)
    {
        OcaString* _Tmp = *_Left;
        *_Left = *_Right;
        *_Right = _Tmp;
    }
    
    internal static unsafe OcaString* IdentityStringPtr(OcaString* _Src)
    {
        return _Src;
    }

    /// <summary>
    /// Overwrites [_First, _Last) with copies of *_Val, advancing _First itself instead of a
    /// separate cursor.
    /// </summary>
    internal static unsafe void FillRangeInPlace(OcaString* _First, OcaString* _Last, OcaString* _Val)
    {
        for (; _First != _Last; _First = (OcaString*)((byte*)_First + 32))
        {
            CopyString(_First, _Val);
        }
    }

    /// <summary>
    /// Moves _Last and _Dest down together so the final element is copied first; the return value
    /// is the start of the written block.
    /// </summary>
    internal static unsafe OcaString* CopyRangeBackwardTagged(OcaString* _First, OcaString* _Last, OcaString* _Dest, std._Nonscalar_ptr_iterator_tag category)
    {
        for (; _First != _Last; )
        {
            _Last = (OcaString*)((byte*)_Last - 32);
            _Dest = (OcaString*)((byte*)_Dest - 32);
            CopyString(_Dest, _Last);
        }
        return _Dest;
    }

    internal static unsafe void AdvanceIterUshort(std.vm* _Where, ushort _Off, std.random_access_iterator_tag category)
    {
        *(int*)_Where = *(int*)_Where + _Off * 32;
    }

    /// <summary>
    /// Linear search that returns the first element StringsEqual reports as matching *_Val, or
    /// _Last when there is none or the range is empty.
    /// </summary>
    internal static unsafe OcaString* FindFirstMatch(OcaString* _First, OcaString* _Last, OcaString* _Val)
    {
        // The end check comes before StringsEqual, so _Last itself is never passed to the native
        // compare.
        for (; _First != _Last && !StringsEqual(_First, _Val); _First = (OcaString*)((byte*)_First + 32))
        {
        }
        return _First;
    }
    
    internal static unsafe std.vm* SetIterValue(std.vm* _Iter, OcaString* _Right)
    {
        *(int*)_Iter = (int)_Right;
        return _Iter;
    }

    /// <summary>
    /// Same search as FindFirstMatch with identical results.
    /// </summary>
    internal static unsafe OcaString* FindFirstMatchAlt(OcaString* _First, OcaString* _Last, OcaString* _Val)
    {
        for (; _First != _Last && !StringsEqual(_First, _Val); _First = (OcaString*)((byte*)_First + 32))
        {
        }
        return _First;
    }

    internal static unsafe std.ea* SetIterValueAlt(std.ea* _Iter, OcaString* _Right)
    {
        *(int*)_Iter = (int)_Right;
        return _Iter;
    }
    
    internal static unsafe OcaPort* ForwardPort(OcaPort* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Hands port iterators, destination and std.vy context to fey with a fresh tag; nothing is
    /// copied in this method.
    /// </summary>
    internal static unsafe OcaPort* CopyPortRange(std.vn _First, 
        std.vn _Last, OcaPort* _Dest, 
        std.vy* _Al)
    {
        std._Nonscalar_ptr_iterator_tag _Ptr;
        _Ptr = new std._Nonscalar_ptr_iterator_tag();
        return fey(_First, _Last, _Dest, _Al, _Ptr);
    }

    internal static unsafe std.ea* SetDataValue(std.ea* self, OcaString* _Right)
    {
        *(int*)self = (int)_Right;
        return self;   
    }

    internal static unsafe OcaString* GetDataValue(std.ea* self)
    {
        return (OcaString*)*(int*)self;
    }
    
    internal static unsafe std.vm* SetIterValueRef(std.vm* self, OcaString* _Right)
    {
        *(int*)self = (int)_Right;
        return self;   
    }

    internal static unsafe OcaString* GetIterValue(std.vm* self)
    {
        return (OcaString*)*(int*)self;
    }

    /// <summary>
    /// Returns a default tag value; both arguments are ignored.
    /// </summary>
    internal static unsafe std._Nonscalar_ptr_iterator_tag GetPointerTag(std.ea* iterator, OcaString** pointer)
    {
        std._Nonscalar_ptr_iterator_tag tag = new std._Nonscalar_ptr_iterator_tag();
        return tag;
    }

    internal static unsafe std.random_access_iterator_tag* ForwardTagVl(std.random_access_iterator_tag* self, std.vl* iterator)
    {
        return self;
    }

    /// <summary>
    /// Always null; RotateRange and RotateCopy pass the same null to RotateElements.
    /// </summary>
    internal static unsafe int* NullIndex(OcaString* value)
    {
        return null;
    }

    /// <summary>
    /// Rotates [_First, _Last) in place so that _Mid moves toward _First, using only pairwise calls
    /// to ffk and no extra buffer.
    /// </summary>
    internal static unsafe void RotateElements(OcaString* _First, OcaString* _Mid, OcaString* _Last, int* distanceTag, OcaString* valueTag)
    {
        // Byte distances are divided by 32 to get element counts; _Count is the size of the
        // leading block and _Total the whole range.
        int _Count = (int)((byte*)_Mid - (byte*)_First >> 5);
        int _Total = (int)((byte*)_Last - (byte*)_First >> 5);
        int _Factor = _Total;
        int _Divisor = _Count;
        // Euclid's algorithm leaves gcd(_Total, _Count) in _Factor. With _Total 6 and _Count 4: 6
        // % 4 = 2, then 4 % 2 = 0, so _Factor is 2.
        while (_Divisor != 0)
        {
            int _Remainder = _Factor % _Divisor;
            _Factor = _Divisor;
            _Divisor = _Remainder;
        }
        // No work when _Count is 0 or equals _Total, because _Factor then equals _Total. The same
        // holds for an empty range, where _Factor is 0.
        if (_Factor < _Total && 0 < _Factor)
        {
            // Stepping by _Stride bytes moves one cycle position, which is _Count elements,
            // forward.
            int _Stride = _Count * 32;
            // Runs _Factor separate cycles, starting each at _Hole and moving the start one
            // element lower each round.
            for (OcaString* _Hole = (OcaString*)((byte*)_First + _Factor * 32); 0 < _Factor; --_Factor, _Hole = (OcaString*)((byte*)_Hole - 32))
            {
                OcaString* _Next1 = _Hole;
                // The first partner is _Count elements ahead of _Hole, or _First if that step
                // would land exactly on _Last.
                OcaString* _Next2 = ((byte*)_Hole + _Stride != (byte*)_Last) ? (OcaString*)((byte*)_Hole + _Stride) : _First;
                do
                {
                    // Each step passes the current slot and its partner to ffk, then carries on
                    // from the partner.
                    ffk(_Next1, _Next2);
                    _Next1 = _Next2;
                    // Elements left between the partner and _Last decide whether the next step
                    // fits before the end or must wrap.
                    int _Remaining = (int)((byte*)_Last - (byte*)_Next2 >> 5);
                    // Wrapping is modular. With _Total 5 and _Count 2, a partner at index 4 has 1
                    // remaining, so the next partner is _First + (2 - 1), index 1, which equals (4
                    // + 2) mod 5.
                    _Next2 = (_Count < _Remaining)
                        ? (OcaString*)((byte*)_Next2 + _Stride)
                        : (OcaString*)((byte*)_First + (_Count - _Remaining) * 32);
                }
                while (_Next2 != _Hole);
            }
        }
    }
    
    internal static unsafe void AdvanceIterOffset(std.vm* _Where, int _Off, std.random_access_iterator_tag category)
    {
        *(int*)_Where = *(int*)_Where + _Off * 32;
    }
    
    internal static unsafe OcaString** IdentityStringPtrPtr(OcaString** _Arg)
    {
        return _Arg;
    }
    
    /// <summary>
    /// Returns true when each element of [_First1, _Last1) matches, through StringsEqual, the
    /// element at the same index from _First2. An empty first range gives true.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ContainsRange(OcaString* _First1, OcaString* _Last1, OcaString* _First2)
    {
        // The byte gap between the two ranges is computed once, so the second element is always
        // found at a fixed offset from the first.
        int _Offset = (int)((byte*)_First2 - (byte*)_First1);
        for (; _First1 != _Last1; _First1 = (OcaString*)((byte*)_First1 + 32))
        {
            if (!StringsEqual(_First1, (OcaString*)((byte*)_First1 + _Offset)))
            {
                return false;
            }
        }
        return true;
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag GetPortPointerTag(std.vn* iterator, 
        OcaPort** pointer)
    {
        std._Nonscalar_ptr_iterator_tag tag = new std._Nonscalar_ptr_iterator_tag();
        return tag;
    }

    /// <summary>
    /// The byte difference is shifted right by 5, so a gap of 96 bytes gives 3. The shift is
    /// arithmetic, so a negative gap gives a negative count.
    /// </summary>
    internal static unsafe int DistanceIter(std.vm* self, std.ea* _Right)
    {
        return *(int*)self - *(int*)_Right >> 5;   
    }

    internal static unsafe int DistanceEa(std.ea* self, std.ea* _Right)
    {
        return *(int*)self - *(int*)_Right >> 5;
    }

    /// <summary>
    /// Returns where the old first element ends up: _First plus (_Last - _Mid) elements. For 5
    /// elements with _Mid at index 2, that is _First + 3.
    /// </summary>
    internal static unsafe OcaString* RotateCopy(OcaString* _First, OcaString* _Mid, OcaString* _Last)
    {
        // Rotation is skipped when either part is empty; the return value is still computed,
        // giving _Last or _First in those cases.
        if (_First != _Mid && _Mid != _Last)
        {
            RotateElements(_First, _Mid, _Last, null, null);
        }
        return (OcaString*)((byte*)_First + ((byte*)_Last - (byte*)_Mid >> 5) * 32);
    }
    
    /// <summary>
    /// Passes both slots straight to ffk, the same call RotateElements makes for each exchange.
    /// </summary>
    internal static unsafe void SwapElements(OcaString* _Left, OcaString* _Right)
    {
        ffk(_Left, _Right);
    }

    /// <summary>
    /// Forwards the iterator pair, destination and allocator to ffo together with a new tag.
    /// </summary>
    internal static unsafe OcaString* CopyRangeVl(std.vl _First, std.vl _Last, 
        OcaString* _Dest, std.StringAllocator* _Al)
    {
        std._Nonscalar_ptr_iterator_tag _Ptr;
        _Ptr = new std._Nonscalar_ptr_iterator_tag();
        return ffo(_First, _Last, _Dest, _Al, _Ptr);
    }

    internal static unsafe std.random_access_iterator_tag* ForwardTagPtr(std.random_access_iterator_tag* self, OcaString** pointer)
    {
        return self;
    }

    /// <summary>
    /// Element count between two addresses; requires _Last not before _First for a non-negative
    /// result.
    /// </summary>
    internal static unsafe int CountElements(OcaString* _First, OcaString* _Last)
    {
        return (int)((byte*)_Last - (byte*)_First >> 5);  
    }

    internal static unsafe void AdvanceStringPtr(OcaString** _Where, int _Off)
    {
        *(int*)_Where = *(int*)_Where + _Off * 32;
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag GetPointerTagVl(std.vl* iterator, OcaString** pointer)
    {
        std._Nonscalar_ptr_iterator_tag tag = new std._Nonscalar_ptr_iterator_tag();
        return tag;
    }

    /// <summary>
    /// Adds the element count of [_First, _Last) to the caller's running total at *_Off rather than
    /// replacing it.
    /// </summary>
    internal static unsafe void AccumulateOffset(OcaString* _First, OcaString* _Last, int* _Off, std.random_access_iterator_tag category)
    {
        *_Off = (int)(*_Off + ((byte*)_Last - (byte*)_First >> 5));
    }

    internal static unsafe void AdvanceStringPtrTag(OcaString** _Where, int _Off, std.random_access_iterator_tag category)
    {
        *(int*)_Where = *(int*)_Where + _Off * 32;
    }
    
    internal static unsafe OcaString* IdentityStringRef(OcaString* _Arg)
    {
        return _Arg;
    }

    internal static unsafe OcaString* GetVlValue(std.vl* self)
    {
        return (OcaString*)*(int*)self;
    }
    
    /// <summary>
    /// Single-element step: adds one 32-byte stride to the stored address.
    /// </summary>
    internal static unsafe std.vl* StepVl(std.vl* self)
    {
        *(int*)self = *(int*)self + 32;
        return self;
    }

    internal static unsafe std.vm* StepVm(std.vm* self)
    {
        *(int*)self = *(int*)self + 32;
        return self;
    }
    
    /// <summary>
    /// Returns self; other is not read.
    /// </summary>
    internal static unsafe OmneoNetworkSignalChannelBridgeProxy* ForwardProxy(
        OmneoNetworkSignalChannelBridgeProxy* self, 
        OmneoNetworkSignalChannelBridgeProxy* other)
    {
        return self;
    }
    
    /// <summary>
    /// Finds the managed handler through the GCHandle word at byte 92 of the native handler and
    /// forwards every argument unchanged.
    /// </summary>
    internal static unsafe void RaiseBridgeConnectionsChanged(OmneoNetworkSignalChannelBridgeNativeEventHandler* self, 
        ushort sessionID, OcaBlob* context, uint emitterONo, e* bridgeConnections, 
        OcaPropertyChangeType changeType)
    {
        // The handle at that offset must already have been set by AllocateHandle; after FreeHandle
        // the word is 0 and no handler can be recovered.
        GetHandleTarget((ww*)((byte*)self + 92)).InternalOnBridgeConnectionsChanged(sessionID, context, emitterONo, bridgeConnections, changeType);
    }

    internal static unsafe void RaiseEnabledChanged(OmneoNetworkSignalChannelBridgeNativeEventHandler* self, 
        ushort sessionID, OcaBlob* context, uint emitterONo, [MarshalAs(UnmanagedType.U1)] bool enabled, OcaPropertyChangeType changeType)
    {
        // Like the other Raise methods, this one has no null check, so the handle's target must be
        // a live handler when the callback arrives.
        GetHandleTarget((ww*)((byte*)self + 92)).InternalOnEnabledChanged(sessionID, context, emitterONo, enabled, changeType);
    }

    internal static unsafe void RaisePortsChanged(OmneoNetworkSignalChannelBridgeNativeEventHandler* self, 
        ushort sessionID, OcaBlob* context, uint emitterONo, OcaWorkerProxyPortList* ports, OcaPropertyChangeType changeType)
    {
        GetHandleTarget((ww*)((byte*)self + 92)).InternalOnPortsChanged(sessionID, context, emitterONo, ports, changeType);
    }

    internal static unsafe void RaiseLabelChanged(OmneoNetworkSignalChannelBridgeNativeEventHandler* self, 
        ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* label, OcaPropertyChangeType changeType)
    {
        GetHandleTarget((ww*)((byte*)self + 92)).InternalOnLabelChanged(sessionID, context, emitterONo, label, changeType);
    }
    
    internal static unsafe void RaiseOwnerChanged(OmneoNetworkSignalChannelBridgeNativeEventHandler* self, 
        ushort sessionID, OcaBlob* context, uint emitterONo, uint owner, OcaPropertyChangeType changeType)
    {
        GetHandleTarget((ww*)((byte*)self + 92)).InternalOnOwnerChanged(sessionID, context, emitterONo, owner, changeType);
    }
    
    internal static unsafe void RaiseLatencyChanged(OmneoNetworkSignalChannelBridgeNativeEventHandler* self, 
        ushort sessionID, OcaBlob* context, uint emitterONo, float latency, OcaPropertyChangeType changeType)
    {
        GetHandleTarget((ww*)((byte*)self + 92)).InternalOnLatencyChanged(sessionID, context, emitterONo, latency, changeType);
    }
    
    /// <summary>
    /// Creates a normal GCHandle, which keeps the handler from being collected until FreeHandle
    /// runs, and stores it in the first 32-bit word of handle.
    /// </summary>
    internal static unsafe ww* AllocateHandle(ww* handle, OmneoNetworkSignalChannelBridgeEventHandler handler)
    {
        // Only the low 32 bits of the handle value are stored, so the slot holds a complete handle
        // only where pointers are 32 bits wide.
        IntPtr _Hptr = (IntPtr)GCHandle.Alloc(handler);
        *(int*)handle = (int)_Hptr.ToPointer();
        return handle;
    }
    
    [SecurityCritical, DebuggerStepThrough]
    internal static unsafe void FreeHandle(ww* handle)
    {
        // Rebuilds the GCHandle from the stored word, frees it, and zeroes the slot so the handler
        // can be collected.
        IntPtr _Hptr = new IntPtr(*(int*)handle);
        GCHandle gcHandle = (GCHandle)_Hptr;
        gcHandle.Free();
        *(int*)handle = 0;
    }

    [DebuggerStepThrough, SecurityCritical]
    internal static unsafe ww* SetHandleTarget(ww* handle, OmneoNetworkSignalChannelBridgeEventHandler handler)
    {
        // Retargets the existing handle in place, so the stored word and every Raise path pick up
        // the new handler without reallocating.
        IntPtr _Hptr = new IntPtr(*(int*)handle);
        GCHandle gcHandle = (GCHandle)_Hptr;
        gcHandle.Target = handler;
        return handle;
    }

    /// <summary>
    /// Returns the handler object behind the stored handle, cast to
    /// OmneoNetworkSignalChannelBridgeEventHandler; the cast fails if another type was stored.
    /// </summary>
    [SecuritySafeCritical]
    internal static unsafe OmneoNetworkSignalChannelBridgeEventHandler GetHandleTarget(ww* handle)
    {
        IntPtr _Hptr = new IntPtr(*(int*)handle);
        GCHandle gcHandle = (GCHandle)_Hptr;
        return (OmneoNetworkSignalChannelBridgeEventHandler)gcHandle.Target;
    }
    
    /// <summary>
    /// Clears all three words without handing any buffer to a release call first.
    /// </summary>
    internal static unsafe void ResetVector(std.xj* self)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
    }

    /// <summary>
    /// This handler and the six after it have empty bodies, so each network event passed to them is
    /// accepted and has no effect.
    /// </summary>
    internal static unsafe void HandleConnectionsChanged(OmneoOcp1Network.EventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* value, 
        OcaPropertyChangeType changeType)
    {
    }

    internal static unsafe void HandleNameChanged(OmneoOcp1Network.EventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* value, 
        OcaPropertyChangeType changeType)
    {
    }

    internal static unsafe void HandleEnabledChanged(OmneoOcp1Network.EventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, 
        [MarshalAs(UnmanagedType.U1)] bool value, OcaPropertyChangeType changeType)
    {
    }

    internal static unsafe void HandleDeviceStateChanged(OmneoOcp1Network.EventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, 
        OcaDeviceState value, OcaPropertyChangeType changeType)
    {
    }

    internal static unsafe void HandleResetCause(OmneoOcp1Network.EventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, 
        OcaResetCause value, OcaPropertyChangeType changeType)
    {
    }

    internal static unsafe void HandleStatusChanged(OmneoOcp1Network.EventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, 
        OcaString* value, OcaPropertyChangeType changeType)
    {
    }

    internal static unsafe void HandleDescriptorListChanged(OmneoOcp1Network.EventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, 
        OcaDeviceManagerProxyManagerDescriptorList* value, OcaPropertyChangeType changeType)
    {
    }
    
    /// <summary>
    /// Zeroes the three words of a std.xu; no other call is made.
    /// </summary>
    internal static unsafe std.xu* InitEmpty(std.xu* self)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
        return self;
    }

    internal static unsafe std.xu* InitEmptyAlloc(std.xu* self, 
        std.xv* _Al)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
        return self;
    }

    /// <summary>
    /// Zeroes the words first so fif works on an empty std.xu and never reads leftover memory.
    /// </summary>
    internal static unsafe std.xu* InitCount(std.xu* self, 
        uint _Count)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
        fif(self, _Count);
        return self;
    }

    /// <summary>
    /// Same zeroing as InitCount, then fhj receives the count and the OmneoDeviceType value.
    /// </summary>
    internal static unsafe std.xu* InitCountValue(std.xu* self, 
        uint _Count, OmneoDeviceType* _Val)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
        fhj(self, _Count, _Val);
        return self;
    }

    internal static unsafe std.xu* InitCountValueAlloc(std.xu* self, 
        uint _Count, OmneoDeviceType* _Val, std.xv* _Al)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
        fhj(self, _Count, _Val);
        return self;
    }

    /// <summary>
    /// Clears self, then hands self and _Right to fhl; _Right's words are not modified here.
    /// </summary>
    internal static unsafe std.xu* InitCopyXu(std.xu* self, 
        std.xu* _Right)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
        fhl(self, _Right);
        return self;
    }

    internal static unsafe std.xu* InitCopyXuAlloc(std.xu* self,
        std.xu* _Right, std.xv* _Al)
    {
        *((int*)self + 0) = 0;
        *((int*)self + 4 / 4) = 0;
        *((int*)self + 8 / 4) = 0;
        fhl(self, _Right);
        return self;
    }

    /// <summary>
    /// Passes self to fjb and then to fhl with _Right. The identity check keeps fjb from running on
    /// the same object fhl is about to read.
    /// </summary>
    internal static unsafe std.xu* AssignXu(std.xu* self, 
        std.xu* _Right)
    {
        if (self != _Right)
        {
            fjb(self);
            fhl(self, _Right);
        }
        return self;
    }
}
