/*
 * Provides the native-memory helpers for two kinds of containers and an event bridge. Contiguous
 * runs of 4-byte OmneoDeviceType values are filled, copied with memmove, searched, compared and
 * rotated through raw pointers. Small iterator structs hold a single 32-bit element pointer that
 * moves in 4-byte steps. An ordered tree container keeps a pointer to a sentinel head node at
 * offset 0 and an element count at offset 4. Its 24-byte nodes hold links, a color byte, a nil
 * flag and a value whose leading uint is the key. The Forward methods read a GCHandle slot 92
 * bytes into a native event handler and pass each property change to the managed
 * OmneoOcp1NetworkEventHandler it targets, so that slot must hold a live handle, as written by
 * AllocateHandle, whenever an event is forwarded.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using Ixdalin.Omneo.Events;

internal unsafe partial class Module1 {
    /// <summary>
    /// Frees a native block; node, buffer and subtree releases below go through this call.
    /// </summary>
    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal extern static unsafe void delete(void* p0);
    /// <summary>
    /// Called by AllocateNodes when a requested node count is too large or the allocation comes
    /// back null; the callers still return null afterwards in case control returns.
    /// </summary>
    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal extern static void ThrowLengthError();
    /// <summary>
    /// ThisCall hook that the tree swap helpers run with both container bases before they exchange
    /// head pointers and counts.
    /// </summary>
    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.ThisCall)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal extern static unsafe void TransferContainerBase(std._Container_base0* p0, std._Container_base0* p1);
    /// <summary>
    /// Overlap-safe byte copy used by the range copy and move helpers; the last argument is a byte
    /// count, so callers multiply element counts by 4 first.
    /// </summary>
    [DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal extern static unsafe void* memmove(void* p0, void* p1, uint p2);

    // copy _Val through [_First, _Last)
    internal static unsafe void FillRange(OmneoDeviceType* _First, OmneoDeviceType* _Last, OmneoDeviceType* _Val) {
        // Stores *_Val into every slot from _First up to but not including _Last; an empty range
        // writes nothing, and the source is re-read through the pointer on each pass.
        if (_First != _Last) {
            do {
                *_First = *_Val;
                ++_First;
            } while (_First != _Last);
        }
    }

    // copy [_First, _Last) backwards to [..., _Dest), memmove
    internal static unsafe OmneoDeviceType* CopyBackward(OmneoDeviceType* _First, OmneoDeviceType* _Last, OmneoDeviceType* _Dest, std._Scalar_ptr_iterator_tag __formal) {
        // Each OmneoDeviceType is 4 bytes, so 3 elements give a 12-byte move whose destination
        // block ends exactly at _Dest; memmove handles overlap when elements shift toward higher
        // addresses in one buffer.
        uint byteCount = (uint)((_Last - _First) * 4);
        OmneoDeviceType* destStart = (OmneoDeviceType*)((byte*)_Dest - byteCount);
        memmove(destStart, _First, byteCount);
        // The start of the copied block is the new position of the first moved element.
        return destStart;
    }

    internal static unsafe void FillCount(OmneoDeviceType* _First, uint _Count, OmneoDeviceType* _Pval, std.xy* __formal, OmneoDeviceType* __formal1, std._Scalar_ptr_iterator_tag __formal2) {
        // Writes *_Pval into _Count consecutive slots from _First; a zero count writes nothing,
        // and the trailing arguments are never read.
        uint remaining = _Count;
        OmneoDeviceType* current = _First;
        if (0u < _Count) {
            do {
                *current = *_Pval;
                --remaining;
                ++current;
            } while (remaining > 0u);
        }
    }

    /// <summary>
    /// Shifting the offset left by 2 turns an element count into bytes, so an offset of 3 moves the
    /// stored 32-bit pointer 12 bytes ahead.
    /// </summary>
    internal static unsafe void AdvanceIterator(std.xg* _Where, ushort _Off, std.random_access_iterator_tag __formal) {
        *(int*)_Where = *(int*)_Where + (_Off << 2);
    }

    // find first matching _Val
    internal static unsafe OmneoDeviceType* FindValue(OmneoDeviceType* _First, OmneoDeviceType* _Last, OmneoDeviceType* _Val) {
        // Linear search that returns a pointer to the first element equal to *_Val, or _Last when
        // none matches; on an empty range _First, which equals _Last, comes back unchanged.
        if (_First != _Last) {
            // The target value is read once before the loop, so _Val is not dereferenced on every
            // step.
            OmneoDeviceType value = *_Val;
            while (*_First != value) {
                ++_First;
                if (_First == _Last) {
                    break;
                }
            }
        }
        return _First;
    }

    /// <summary>
    /// The iterator's only field is the element pointer, stored as a 32-bit int; the same iterator
    /// is returned for chaining.
    /// </summary>
    internal static unsafe std.xg* AssignIterator(std.xg* _Iter, OmneoDeviceType* _Right) {
        *(int*)_Iter = (int)_Right;
        return _Iter;
    }

    /// <summary>
    /// Same search as FindValue, returning the first match or _Last when nothing matches.
    /// </summary>
    internal static unsafe OmneoDeviceType* FindFirstValue(OmneoDeviceType* _First, OmneoDeviceType* _Last, OmneoDeviceType* _Val) {
        if (_First != _Last) {
            OmneoDeviceType value = *_Val;
            while (*_First != value) {
                ++_First;
                if (_First == _Last) {
                    break;
                }
            }
        }
        return _First;
    }

    internal static unsafe std.xe* AssignNodeIterator(std.xe* _Iter, OmneoDeviceType* _Right) {
        *(int*)_Iter = (int)_Right;
        return _Iter;
    }

    // unwrap iterator argument
    internal static unsafe Ocp1NetworkSystemInterfaceID* Identity(Ocp1NetworkSystemInterfaceID* _Arg) {
        return _Arg;
    }

    /// <summary>
    /// Passes the range and destination to fpq along with a freshly built non-scalar iterator tag,
    /// and returns whatever fpq returns.
    /// </summary>
    internal static unsafe Ocp1NetworkSystemInterfaceID* CopyUnchecked(std.xh _First, std.xh _Last, Ocp1NetworkSystemInterfaceID* _Dest, std.yo* _Al) {
        std._Nonscalar_ptr_iterator_tag tag = new std._Nonscalar_ptr_iterator_tag();
        return fpq(_First, _Last, _Dest, _Al, tag);
    }

    internal static unsafe void AssignIfNotNull(std.xv* self, OmneoDeviceType* _Ptr, OmneoDeviceType* _Val) {
        // A null slot pointer is skipped silently; otherwise the value is copied into the slot.
        if (_Ptr != null) {
            *_Ptr = *_Val;
        }
    }

    internal static unsafe std.xe* SetNodeIterator(std.xe* self, OmneoDeviceType* _Right) {
        *(int*)self = (int)_Right;
        return self;
    }

    internal static unsafe OmneoDeviceType* IteratorValue(std.xe* self) {
        // Reads the stored 32-bit field back as an element pointer.
        return (OmneoDeviceType*)*(int*)self;
    }

    internal static unsafe std.xg* SetIterator(std.xg* self, OmneoDeviceType* _Right) {
        *(int*)self = (int)_Right;
        return self;
    }

    internal static unsafe OmneoDeviceType* IteratorValue(std.xg* self) {
        return (OmneoDeviceType*)*(int*)self;
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag PointerCategory(std.xe* _Arg1, OmneoDeviceType** _Arg2) {
        return new std._Nonscalar_ptr_iterator_tag();
    }

    internal static unsafe std.random_access_iterator_tag* IteratorCategory(std.random_access_iterator_tag* result, std.xf* _Iter) {
        return result;
    }

    internal static unsafe void ConstructAt(std.xv* self, OmneoDeviceType* _Ptr, OmneoDeviceType* _V0) {
        // The try/finally leaves done false only when the copy is exited through an exception, and
        // only then is the slot passed to delete; on a normal return nothing is freed.
        OmneoDeviceType* original = _Ptr;
        bool done = false;
        try {
            if (_Ptr != null) {
                *_Ptr = *_V0;
            }
            done = true;
        } finally {
            if (!done) {
                delete((void*)original, (void*)_Ptr);
            }
        }
    }

    internal static unsafe int* NullPointer(OmneoDeviceType* _Arg) {
        // Returns null whatever element pointer is passed.
        return null;
    }

    // rotate [_First, _Last), random-access iterators
    internal static unsafe void RotateRange(OmneoDeviceType* _First, OmneoDeviceType* _Mid, OmneoDeviceType* _Last, int* __formal, OmneoDeviceType* __formal1) {
        // Rotates left by shift = _Mid - _First using cycle swaps; the first loop computes the
        // greatest common divisor of count and shift, which is the number of separate cycles to
        // walk.
        int shift = (int)(_Mid - _First);
        int count = (int)(_Last - _First);
        int factor = count;
        int divisor = shift;
        if (shift != 0) {
            int remainder;
            do {
                remainder = factor % divisor;
                factor = divisor;
                divisor = remainder;
            } while (remainder != 0);
        }
        // A shift of 0 or one equal to count leaves factor equal to count, so nothing moves;
        // otherwise cycles run from start offsets factor, factor-1, down to 1.
        if (factor < count && 0 < factor) {
            OmneoDeviceType* start = _First + factor;
            // Example: a b c d e with shift 2 gives a divisor of 1 and one cycle from offset 1
            // that swaps slots (1,3), (3,0), (0,2), (2,4), giving c d e a b.
            do {
                OmneoDeviceType* hole = start;
                OmneoDeviceType* next = start + shift;
                // Stepping shift ahead wraps to _First when it lands exactly on _Last.
                OmneoDeviceType* source = next != _Last ? next : _First;
                OmneoDeviceType* target;
                do {
                    OmneoDeviceType hold = *hole;
                    *hole = *source;
                    *source = hold;
                    hole = source;
                    // The next position is source + shift taken modulo the range length, found
                    // from the room left before _Last so no pointer past _Last is formed.
                    int tail = (int)(_Last - source);
                    if (shift < tail) {
                        target = source + shift;
                    } else {
                        target = _First + (shift - tail);
                    }
                    source = target;
                } while (target != start);
                --factor;
                --start;
            } while (factor > 0);
        }
    }

    /// <summary>
    /// Same byte advance as AdvanceIterator but with a signed offset, so a negative count moves the
    /// pointer backwards.
    /// </summary>
    internal static unsafe void AdvancePointer(std.xg* _Where, int _Off, std.random_access_iterator_tag __formal) {
        *(int*)_Where = *(int*)_Where + (_Off << 2);
    }

    // copy [_First, _Last) to [_Dest, ...), memmove
    internal static unsafe OmneoDeviceType* CopyRangeTo(OmneoDeviceType* _First, OmneoDeviceType* _Last, OmneoDeviceType* _Dest, std.xy* __formal, std._Scalar_ptr_iterator_tag __formal1) {
        // Copies forward and returns the position just past the last element written, so 3
        // elements copied to _Dest return _Dest + 3.
        uint byteCount = (uint)((_Last - _First) * 4);
        return (OmneoDeviceType*)((byte*)memmove(_Dest, _First, byteCount) + byteCount);
    }

    // assign _Count * _Val to [_Dest, ...)
    internal static unsafe OmneoDeviceType* FillN(OmneoDeviceType* _Dest, uint _Count, OmneoDeviceType* _Val) {
        // Returns one past the last slot written; with _Count 0 the returned pointer is _Dest
        // itself.
        if (0u < _Count) {
            do {
                *_Dest = *_Val;
                --_Count;
                ++_Dest;
            } while (_Count > 0u);
        }
        return _Dest;
    }

    internal static unsafe void ConstructValue(std.xv* self, OmneoDeviceType* _Ptr, OmneoDeviceType* _V0) {
        // Same guarded copy as ConstructAt: a null slot is skipped, and delete runs only if the
        // copy exits through an exception.
        OmneoDeviceType* original = _Ptr;
        bool done = false;
        try {
            if (_Ptr != null) {
                *_Ptr = *_V0;
            }
            done = true;
        } finally {
            if (!done) {
                delete((void*)original, (void*)_Ptr);
            }
        }
    }

    internal static unsafe void ReleaseSlot(std.xv* self, OmneoDeviceType* _Ptr) {
    }

    internal static unsafe OmneoDeviceType** Identity(OmneoDeviceType** _Arg) {
        return _Arg;
    }

    // move [_First, _Last) to [_Dest, ...), memmove
    internal static unsafe OmneoDeviceType* MoveRange(OmneoDeviceType* _First, OmneoDeviceType* _Last, OmneoDeviceType* _Dest, std.xy* __formal, OmneoDeviceType* __formal1, std._Scalar_ptr_iterator_tag __formal2) {
        // Same byte move and return value as CopyRangeTo; memmove keeps the result correct when
        // the ranges overlap.
        uint byteCount = (uint)((_Last - _First) * 4);
        return (OmneoDeviceType*)((byte*)memmove(_Dest, _First, byteCount) + byteCount);
    }

    // compare [_First1, _Last1) to [_First2, ...)
    internal static unsafe bool RangesEqual(OmneoDeviceType* _First1, OmneoDeviceType* _Last1, OmneoDeviceType* _First2) {
        // The distance between the two starts is computed once, so each element is compared with
        // the one at the same index in the second range; an empty first range is equal without
        // reading the second, and the first mismatch returns false.
        if (_First1 != _Last1) {
            long offset = _First2 - _First1;
            do {
                if (*_First1 != *(_First1 + offset)) {
                    return false;
                }
                ++_First1;
            } while (_First1 != _Last1);
        }
        return true;
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag PointerCategory(std.xh* _Arg1, Ocp1NetworkSystemInterfaceID** _Arg2) {
        return new std._Nonscalar_ptr_iterator_tag();
    }

    internal static unsafe int IteratorDifference(std.xg* self, std.xe* _Right) {
        // Subtraction binds tighter than the shift, so the byte distance is divided by 4: pointers
        // 16 bytes apart give 4, and a distance of -4 bytes gives -1.
        return *(int*)self - *(int*)_Right >> 2;
    }

    internal static unsafe int IteratorDifference(std.xe* self, std.xe* _Right) {
        return *(int*)self - *(int*)_Right >> 2;
    }

    // rotate [_First, _Last) and return the new position of _First
    internal static unsafe OmneoDeviceType* RotateRangeResult(OmneoDeviceType* _First, OmneoDeviceType* _Mid, OmneoDeviceType* _Last) {
        // Rotation is skipped when either part is empty, since nothing would move. The result is
        // where the old first element lands: with _Mid 2 and _Last 5 elements after _First it
        // returns _First + 3.
        if (_First != _Mid && _Mid != _Last) {
            RotateRange(_First, _Mid, _Last, null, null);
        }
        return _First + (_Last - _Mid);
    }

    internal static unsafe void SwapValues(OmneoDeviceType* _Left, OmneoDeviceType* _Right) {
        // Exchanges the values through a temporary; the same pointer passed twice leaves the value
        // unchanged.
        OmneoDeviceType hold = *_Left;
        *_Left = *_Right;
        *_Right = hold;
    }

    internal static unsafe OmneoDeviceType* CopyUnchecked(std.xf _First, std.xf _Last, OmneoDeviceType* _Dest, std.xy* _Al) {
        // Selects fqg by passing a new non-scalar iterator tag with the range, destination and
        // allocator.
        std._Nonscalar_ptr_iterator_tag tag = new std._Nonscalar_ptr_iterator_tag();
        return fqg(_First, _Last, _Dest, _Al, tag);
    }

    internal static unsafe std.random_access_iterator_tag* IteratorCategory(std.random_access_iterator_tag* result, OmneoDeviceType** _Iter) {
        return result;
    }

    internal static unsafe int Distance(OmneoDeviceType* _First, OmneoDeviceType* _Last) {
        // Element count between the pointers as an int, negative when _Last precedes _First.
        return (int)(_Last - _First);
    }

    internal static unsafe void AdvanceOffset(OmneoDeviceType** _Where, int _Off) {
        *(int*)_Where = *(int*)_Where + (_Off << 2);
    }

    internal static unsafe void SwapValuesAlt(OmneoDeviceType* _Left, OmneoDeviceType* _Right) {
        OmneoDeviceType hold = *_Left;
        *_Left = *_Right;
        *_Right = hold;
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag PointerCategory(std.xf* _Arg1, OmneoDeviceType** _Arg2) {
        return new std._Nonscalar_ptr_iterator_tag();
    }

    /// <summary>
    /// Adds the element count of [_First, _Last) to the running total at *_Off instead of
    /// overwriting it.
    /// </summary>
    internal static unsafe void AddDistance(OmneoDeviceType* _First, OmneoDeviceType* _Last, int* _Off, std.random_access_iterator_tag __formal) {
        *_Off = (int)(*_Off + (_Last - _First));
    }

    internal static unsafe void AdvancePointer(OmneoDeviceType** _Where, int _Off, std.random_access_iterator_tag __formal) {
        *(int*)_Where = *(int*)_Where + (_Off << 2);
    }

    internal static unsafe OmneoDeviceType* Identity(OmneoDeviceType* _Arg) {
        return _Arg;
    }

    internal static unsafe OmneoDeviceType* IteratorValue(std.xf* self) {
        return (OmneoDeviceType*)*(int*)self;
    }

    internal static unsafe std.xf* PreIncrement(std.xf* self) {
        *(int*)self = *(int*)self + 4;
        return self;
    }

    internal static unsafe std.xg* PreIncrement(std.xg* self) {
        *(int*)self = *(int*)self + 4;
        return self;
    }

    internal static unsafe OmneoOcp1NetworkProxy* CopyProxy(OmneoOcp1NetworkProxy* self, OmneoOcp1NetworkProxy* _Right) {
        return self;
    }

    internal static unsafe void ForwardLabelChanged(OmneoOcp1NetworkNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* label, OcaPropertyChangeType changeType) {
        // The slot at byte offset 92 of the native handler holds the GCHandle; its managed target
        // receives the event with every argument passed through unchanged.
        GetHandleTarget((zk*)((byte*)self + 92)).InternalOnLabelChanged(sessionID, context, emitterONo, label, changeType);
    }

    internal static unsafe void ForwardOwnerChanged(OmneoOcp1NetworkNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, uint owner, OcaPropertyChangeType changeType) {
        GetHandleTarget((zk*)((byte*)self + 92)).InternalOnOwnerChanged(sessionID, context, emitterONo, owner, changeType);
    }

    internal static unsafe void ForwardIdAdvertisedChanged(OmneoOcp1NetworkNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkNodeID* idAdvertised, OcaPropertyChangeType changeType) {
        // Same forwarding as the label change; pointer arguments such as the node ID refer to
        // native data and reach the managed handler as raw pointers.
        GetHandleTarget((zk*)((byte*)self + 92)).InternalOnIDAdvertisedChanged(sessionID, context, emitterONo, idAdvertised, changeType);
    }

    internal static unsafe void ForwardSystemInterfacesChanged(OmneoOcp1NetworkNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkProxyNetworkSystemInterfaceIDList* interfaces, OcaPropertyChangeType changeType) {
        GetHandleTarget((zk*)((byte*)self + 92)).InternalOnSystemInterfacesChanged(sessionID, context, emitterONo, interfaces, changeType);
    }

    internal static unsafe void ForwardMediaPortsChanged(OmneoOcp1NetworkNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkProxyONoList* mediaPorts, OcaPropertyChangeType changeType) {
        GetHandleTarget((zk*)((byte*)self + 92)).InternalOnMediaPortsChanged(sessionID, context, emitterONo, mediaPorts, changeType);
    }

    internal static unsafe void ForwardStatisticsChanged(OmneoOcp1NetworkNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkStatistics* statistics, OcaPropertyChangeType changeType) {
        GetHandleTarget((zk*)((byte*)self + 92)).InternalOnStatisticsChanged(sessionID, context, emitterONo, statistics, changeType);
    }

    internal static unsafe void ForwardDeviceTypeChanged(OmneoOcp1NetworkNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OmneoDeviceType deviceType, OcaPropertyChangeType changeType) {
        // The device type travels by value, unlike the pointer-based payloads of the other change
        // events.
        GetHandleTarget((zk*)((byte*)self + 92)).InternalOnCurrentDeviceTypeChanged(sessionID, context, emitterONo, deviceType, changeType);
    }

    internal static unsafe zk* AllocateHandle(zk* result, OmneoOcp1NetworkEventHandler value)
    {
        // GCHandle.Alloc without a type makes a normal handle, which keeps the handler reachable
        // by the garbage collector until FreeHandle; the handle's value is stored as a 32-bit int
        // in the first field of result.
        System.IntPtr handle = (System.IntPtr)GCHandle.Alloc((object)value);
        *(int*)result = (int)handle.ToPointer();
        return result;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void FreeHandle(zk* t)
    {
        // Rebuilds the GCHandle from the stored 32-bit value and frees it; the slot is then zeroed
        // so it no longer holds the released handle value.
        IntPtr handle = new IntPtr(*(int*)t);
        GCHandle target = (GCHandle)handle;
        target.Free();
        *(int*)t = 0;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe zk* SetHandleTarget(zk* t, OmneoOcp1NetworkEventHandler value)
    {
        // Retargets the existing handle instead of allocating a new one, so the slot keeps the
        // same value and the old target needs no separate Free.
        IntPtr handle = new IntPtr(*(int*)t);
        GCHandle target = (GCHandle)handle;
        target.Target = (object)value;
        return t;
    }

    [SecuritySafeCritical]
    internal static unsafe OmneoOcp1NetworkEventHandler GetHandleTarget(zk* t)
    {
        // Each Forward method calls this on every event to reach the current handler object.
        IntPtr handle = new IntPtr(*(int*)t);
        GCHandle target = (GCHandle)handle;
        return (OmneoOcp1NetworkEventHandler)target.Target;
    }

    /// <summary>
    /// Head and count are zeroed before fvf runs, so fvf sees an empty container; its result
    /// becomes the head pointer at offset 0.
    /// </summary>
    internal static unsafe void InitializeContainer(std.zr* self) {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)self = (int)fvf(self);
    }

    internal static unsafe void ReleaseContainer(std.zs* self) {
        delete((void*)*(int*)self);
    }

    /// <summary>
    /// Same setup as InitializeContainer, reached through a cast because both container types share
    /// the head pointer at 0 and the count at 4.
    /// </summary>
    internal static unsafe void InitializeListContainer(std.zs* self) {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)self = (int)fvf((std.zr*)self);
    }

    internal static unsafe void ReleaseSetContainer(std.zt* self) {
        delete((void*)*(int*)self);
    }

    /// <summary>
    /// Every ConstructSet overload without a source set builds an empty set the same way; the
    /// comparer and allocator arguments are not read.
    /// </summary>
    internal static unsafe std.zv* ConstructSet(std.zv* self) {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)self = (int)fvf((std.zr*)self);
        return self;
    }

    internal static unsafe std.zv* ConstructSet(std.zv* self, std.zw* _Al) {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)self = (int)fvf((std.zr*)self);
        return self;
    }

    /// <summary>
    /// Building from another set is handed to ftb with both sets and the allocator.
    /// </summary>
    internal static unsafe std.zv* ConstructSet(std.zv* self, std.zv* _Right, std.zw* _Al) {
        ftb((std.zu*)self, (std.zu*)_Right, _Al);
        return self;
    }

    internal static unsafe std.zv* ConstructSet(std.zv* self, std.wu* _Pred) {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)self = (int)fvf((std.zr*)self);
        return self;
    }

    internal static unsafe std.zv* ConstructSet(std.zv* self, std.wu* _Pred, std.zw* _Al) {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)self = (int)fvf((std.zr*)self);
        return self;
    }

    internal static unsafe std.zv* CopySet(std.zv* self, std.zv* _Right) {
        // Copying is delegated to hii here and to hih in the allocator overload; self is returned
        // for chaining.
        hii((std.zu*)self, (std.zu*)_Right);
        return self;
    }

    internal static unsafe std.zv* CopySet(std.zv* self, std.zv* _Right, std.zw* _Al) {
        hih((std.zu*)self, (std.zu*)_Right, _Al);
        return self;
    }

    internal static unsafe std.zv* AssignSet(std.zv* self, std.zv* _Right) {
        AssignTree((std.zu*)self, (std.zu*)_Right);
        return self;
    }

    internal static unsafe void SwapSet(std.zv* self, std.zv* _Right) {
        SwapTreeContents((std.zu*)self, (std.zu*)_Right);
    }

    internal static unsafe std.zu* InitializeTree(std.zu* self, std.wu* _Parg, std.zw* _Al) {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)self = (int)fvf((std.zr*)self);
        return self;
    }

    internal static unsafe std.zu* AssignTree(std.zu* self, std.zu* _Right) {
        // Self-assignment does nothing. Otherwise ftx runs on self first, and the swap then gives
        // self the tree and count of _Right, leaving _Right with what self held after ftx.
        if (self != _Right) {
            ftx(self);
            SwapContents(self, _Right);
        }
        return self;
    }

    internal static unsafe void SwapContents(std.zu* self, std.zu* _Right) {
        // The native hook sees both container bases before the head pointer at offset 0 and the
        // count at offset 4 are exchanged; no nodes are copied or relinked here.
        TransferContainerBase((std._Container_base0*)self, (std._Container_base0*)_Right);
        int head = *(int*)self;
        *(int*)self = *(int*)_Right;
        *(int*)_Right = head;
        uint size = (uint)*(int*)((byte*)self + 4);
        *(int*)((byte*)self + 4) = *(int*)((byte*)_Right + 4);
        *(int*)((byte*)_Right + 4) = (int)size;
    }

    internal static unsafe std.zp* InsertWithHint(std.zu* self, std.zp* result, std.zo _Where, std.zx* _Val) {
        // The hint, value and bbt go to fxp, which writes the resulting iterator into result.
        fxp(self, result, _Where, _Val, bbt);
        return result;
    }

    internal static unsafe std.zp* EraseAt(std.zu* self, std.zp* result, std.zo _Where) {
        // fuz supplies a node, and its value area at offset 16 is passed along with the node
        // itself to fxr.
        std.aae* node = fuz((std.zs*)self);
        fxr(self, result, _Where, (std.zx*)((byte*)node + 16), node);
        return result;
    }

    internal static unsafe std.zp* End(std.zu* self, std.zp* result) {
        *(int*)result = *(int*)self;
        return result;
    }

    internal static unsafe std.zo* End(std.zu* self, std.zo* result) {
        *(int*)result = *(int*)self;
        return result;
    }

    internal static unsafe std.zo* ConstEnd(std.zu* self, std.zo* result) {
        *(int*)result = *(int*)self;
        return result;
    }

    internal static unsafe uint CountOf(std.zu* self) {
        return (uint)*(int*)((byte*)self + 4);
    }

    internal static unsafe uint MaxSize(std.zu* self) {
        // Same limit as the node allocator: 178956970 nodes of 24 bytes is the largest count whose
        // byte size still fits in a 32-bit uint.
        return 178956970u;
    }

    internal static unsafe bool IsEmpty(std.zu* self) {
        return *(int*)((byte*)self + 4) == 0;
    }

    internal static unsafe std.zw* GetAllocator(std.zu* self, std.zw* result) {
        return result;
    }

    internal static unsafe std.wu* KeyComparer(std.zu* self, std.wu* result) {
        return result;
    }

    internal static unsafe std.aab.value_compare* ValueComparer(std.zu* self, std.aab.value_compare* result) {
        return result;
    }

    internal static unsafe std.zp* EmplaceWithHint(std.zu* self, std.zp* result, std.zo _Where, std.zx* _Val) {
        fxt(self, result, _Where, _Val, bbt);
        return result;
    }

    internal static unsafe std.zp* LowerBound(std.zu* self, std.zp* result, uint* _Keyval) {
        *(int*)result = (int)hil(self, _Keyval);
        return result;
    }

    internal static unsafe std.zo* LowerBound(std.zu* self, std.zo* result, uint* _Keyval) {
        *(int*)result = (int)fui(self, _Keyval);
        return result;
    }

    internal static unsafe std.zp* UpperBound(std.zu* self, std.zp* result, uint* _Keyval) {
        *(int*)result = (int)him(self, _Keyval);
        return result;
    }

    internal static unsafe std.zo* UpperBound(std.zu* self, std.zo* result, uint* _Keyval) {
        *(int*)result = (int)fuo(self, _Keyval);
        return result;
    }

    internal static unsafe void SwapTreeContents(std.zu* self, std.zu* _Right) {
        // Same exchange as SwapContents but guarded, so swapping a tree with itself does nothing,
        // not even the native hook.
        if (self != _Right) {
            TransferContainerBase((std._Container_base0*)self, (std._Container_base0*)_Right);
            int head = *(int*)self;
            *(int*)self = *(int*)_Right;
            *(int*)_Right = head;
            uint size = (uint)*(int*)((byte*)self + 4);
            *(int*)((byte*)self + 4) = *(int*)((byte*)_Right + 4);
            *(int*)((byte*)_Right + 4) = (int)size;
        }
    }

    internal static unsafe void FreeNode(std.zu* self, std.aae* _Newnode) {
        delete((void*)_Newnode);
    }

    internal static unsafe void FreeNode(std.zu* self, std._Nil _Arg) {
    }

    internal static unsafe std.aae* CopyNode(std.zu* self, std.aae* _Rootnode, std.ot __formal, std.ot __formal1) {
        // Only the value area at offset 16 of _Rootnode is passed to fyb, not its links; the node
        // fyb returns is the result.
        return fyb((std.zs*)self, (std.zx*)((byte*)_Rootnode + 16));
    }

    // erase the subtree at _Rootnode without rebalancing
    internal static unsafe void EraseSubtree(std.zu* self, std.aae* _Rootnode) {
        // The loop stops at a node whose nil flag at offset 13 is set, so the nil-flagged head is
        // never freed. Each right child at offset 8 is erased recursively, while left children at
        // offset 0 are followed in the loop. The left link is read before its node is deleted.
        std.aae* node = _Rootnode;
        while (*(sbyte*)((byte*)node + 13) == 0) {
            EraseSubtree(self, (std.aae*)*(int*)((byte*)node + 8));
            node = (std.aae*)*(int*)node;
            delete((void*)_Rootnode);
            _Rootnode = node;
        }
    }

    internal static unsafe std.aae** RootPointerSlot(std.zu* self) {
        // The head pointer is read from offset 0 of the container; this returns the address of the
        // head's link at offset 0, and the next two return its links at offsets 8 and 4.
        return (std.aae**)*(int*)self;
    }

    internal static unsafe std.aae** HeadPointerSlot(std.zu* self) {
        return (std.aae**)(*(int*)self + 8);
    }

    internal static unsafe std.aae** TailPointerSlot(std.zu* self) {
        return (std.aae**)(*(int*)self + 4);
    }

    internal static unsafe uint* KeyOf(std.zu* self, std.zx* _Val) {
        return (uint*)_Val;
    }

    /// <summary>
    /// The key is the uint at the start of the value, so a node's key sits 16 bytes into the node.
    /// </summary>
    internal static unsafe uint* KeyOf(std.zu* self, std.aae* _Pnode) {
        return (uint*)((byte*)_Pnode + 16);
    }

    internal static unsafe std.zt* InitializeSetContainer(std.zt* self, std.wu* __formal, std.zw* _Al) {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)self = (int)fvf((std.zr*)self);
        return self;
    }

    internal static unsafe std.wu* KeyComparer(std.zt* self, std.wu* result) {
        return result;
    }

    internal static unsafe void DestroyComparer(std.zt* self, std.wu* _Arg) {
    }

    internal static unsafe void DestroyComparerBase(std.zt* self, std.wu* _Arg) {
    }

    internal static unsafe std.zs* ConstructListContainer(std.zs* self, std.zw* _Al) {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)self = (int)fvf((std.zr*)self);
        return self;
    }

    internal static unsafe void FreeNode(std.zs* self, std.aae* _Pnode) {
        delete((void*)_Pnode);
    }

    internal static unsafe std.zw* ConstructAllocator(std.zw* self) {
        return self;
    }

    internal static unsafe std.zr* ConstructContainer(std.zr* self, std.zw* _Al) {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)self = (int)fvf(self);
        return self;
    }

    internal static unsafe void ReleaseBuffer(std.zr* self) {
        delete((void*)*(int*)self);
    }

    internal static unsafe void ReleaseAllocator(std.zr* self, std.aaf* _Al) {
    }

    internal static unsafe void ReleaseContainerBase(std.zr* self, std.zr* _Right) {
    }

    internal static unsafe void FreeNode(std.zr* self, std.aae* _Pnode) {
        delete((void*)_Pnode);
    }

    internal static unsafe std.aaf* GetNodeAllocator(std.zr* self, std.aaf* result) {
        return result;
    }

    /// <summary>
    /// Only head and count are zeroed; unlike the other initializers, fvf is not called, so the
    /// head stays null.
    /// </summary>
    internal static unsafe std.zq* ConstructContainerBase(std.zq* self) {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        return self;
    }

    internal static unsafe sbyte* NodeColorPointer(std.aae* _Pnode) {
        // Node layout used throughout: left link at 0, parent at 4, right at 8, color byte at 12,
        // nil flag at 13 and the value from 16, in a 24-byte node.
        return (sbyte*)((byte*)_Pnode + 12);
    }

    internal static unsafe sbyte* NodeIsNilPointer(std.aae* _Pnode) {
        return (sbyte*)((byte*)_Pnode + 13);
    }

    internal static unsafe std.aae** NodeLeftPointer(std.aae* _Pnode) {
        return (std.aae**)_Pnode;
    }

    internal static unsafe std.aae** NodeParentPointer(std.aae* _Pnode) {
        return (std.aae**)((byte*)_Pnode + 4);
    }

    internal static unsafe std.aae** NodeRightPointer(std.aae* _Pnode) {
        return (std.aae**)((byte*)_Pnode + 8);
    }

    internal static unsafe std.zx* NodeValuePointer(std.aae* _Pnode) {
        return (std.zx*)((byte*)_Pnode + 16);
    }

    internal static unsafe bool LessThanUnsigned(std.wu* self, uint* _Left, uint* _Right) {
        // Tree order compares keys as unsigned 32-bit values, so 4294967295 sorts after 1.
        return *_Left < *_Right;
    }

    internal static unsafe std.aaf* SelectAllocator(std.aaf* self, std.aaf* result) {
        return result;
    }

    internal static unsafe std.aaf* ConstructNodeAllocator(std.aaf* self) {
        return self;
    }

    internal static unsafe std.aae* AllocateNodes(std.aaf* self, uint _Count) {
        // A zero count allocates nothing and returns null. Above 178956970 the size _Count * 24
        // would overflow a uint (178956971 * 24 exceeds 4294967295), so ThrowLengthError is
        // called; it is also called when @new returns null, and null is returned if control comes
        // back.
        void* memory = null;
        if (_Count != 0u) {
            if (178956970u < _Count) {
                ThrowLengthError();
                return null;
            }
            memory = @new(_Count * 24u);
            if (memory == null) {
                ThrowLengthError();
                return null;
            }
        }
        return (std.aae*)memory;
    }

    internal static unsafe void DeallocateNodes(std.aaf* self, std.aae* _Ptr, uint _Count) {
        // The count is ignored; the whole block is passed to delete.
        delete((void*)_Ptr);
    }

    internal static unsafe uint MaxNodeCount(std.aaf* self) {
        return 178956970u;
    }

    internal static unsafe std.zp* InitializeIterator(std.zp* self, std.aae* _Pnode, std.zq* _Plist) {
        *(int*)self = (int)_Pnode;
        return self;
    }

    internal static unsafe std.zx* ValuePointerFromIterator(std.zp* self) {
        // An iterator holds only the node pointer, and the value starts 16 bytes into the node.
        return (std.zx*)(*(int*)self + 16);
    }

    internal static unsafe std.zo* InitializeIterator(std.zo* self, std.aae* _Pnode, std.zq* _Plist) {
        *(int*)self = (int)_Pnode;
        return self;
    }

    internal static unsafe std.zx* ValuePointerFromIterator(std.zo* self) {
        return (std.zx*)(*(int*)self + 16);
    }

    internal static unsafe std.zo* PreIncrementIterator(std.zo* self) {
        // Advancing to the next node is left to fwq, which works on the same node pointer through
        // the base iterator type.
        fwq((std.aag*)self);
        return self;
    }

    internal static unsafe bool IteratorEquals(std.zo* self, std.zo* _Right) {
        // Two iterators are equal exactly when they hold the same node address.
        return *(int*)self == *(int*)_Right;
    }

    internal static unsafe bool IteratorNotEquals(std.zo* self, std.zo* _Right) {
        return *(int*)self != *(int*)_Right;
    }

    internal static unsafe std.aae* NodeFromIterator(std.aag* self) {
        return (std.aae*)*(int*)self;
    }

    internal static unsafe std.aab.value_compare* ConstructValueCompare(std.aab.value_compare* self, std.wu _Pred) {
        return self;
    }

    internal static unsafe std.aaf* ConstructNodeAllocator(std.aaf* self, std.aah* _Right) {
        return self;
    }

    internal static unsafe std.aah* ConstructAllocator(std.aah* self) {
        return self;
    }

    internal static unsafe void DeallocateNodes(std.aah* self, std.aae* _Ptr, uint __formal) {
        delete((void*)_Ptr);
    }

    internal static unsafe std.aae* AllocateNodes(std.aah* self, uint _Count) {
        // Same zero-count, size-limit and null checks as the other AllocateNodes overload.
        void* memory = null;
        if (_Count != 0u) {
            if (178956970u < _Count) {
                ThrowLengthError();
                return null;
            }
            memory = @new(_Count * 24u);
            if (memory == null) {
                ThrowLengthError();
                return null;
            }
        }
        return (std.aae*)memory;
    }

    internal static unsafe uint MaxNodeCount(std.aah* _Al) {
        return 178956970u;
    }

    internal static unsafe std.aah* ConstructAllocator(std.aah* self, std.aah* _Al) {
        return self;
    }

    internal static unsafe std.zx* DereferenceIterator(std.zp* self) {
        return (std.zx*)(*(int*)self + 16);
    }

    internal static unsafe std.zx* DereferenceIterator(std.zo* self) {
        return (std.zx*)(*(int*)self + 16);
    }

    internal static unsafe std.aag* InitializeIterator(std.aag* self, std.aae* _Pnode, std.zq* _Plist) {
        *(int*)self = (int)_Pnode;
        return self;
    }

    internal static unsafe std.zx* Forward(std.zx* _Val) {
        // Forward and Move return the pointer unchanged; no value is copied here.
        return _Val;
    }

    internal static unsafe std.zx* Move(std.zx* _Val) {
        return _Val;
    }

    internal static unsafe std.aah* SelectAllocator(std.aah* self, std.aah* result) {
        return result;
    }
}
