/*
 * Static interop helpers that let managed code work on native memory laid out as raw records and
 * 8-byte slots. Managed objects (an OmneoDanteNodeEventHandler or an AppDomain) are parked in an
 * 8-byte native slot as a GCHandle value. Allocate* stores that value, Get* and Set* read or
 * retarget it, and Free* releases it and zeroes the slot, so the required order is allocate, use,
 * then free once. Three parallel families handle contiguous arrays of RstpPortStateInformation
 * (24-byte stride), SubdomainItem (64-byte) and ArniRedundantUnicastDevice (96-byte): each
 * container record keeps the head element address in its first 8 bytes, indexing adds position
 * times the stride to that head, and iterators are single 8-byte addresses compared by value.
 * Allocation and release forward the count and the same stride to flh and fli, while insertion and
 * storage release forward to per-family helpers; many other accessors return a pointer argument
 * unchanged or at the same address.
 */
using System;
using System.Runtime.InteropServices;
using Ixdalin.Omneo.HostInterface.Events;
using Ixdalin.Omneo.HostInterface.Interfaces;

internal partial class Module1
{
    /// <summary>
    /// Returns self untouched; the result depends only on the first argument, so callers get back
    /// the address they passed in.
    /// </summary>
    internal static unsafe std.fm* IdentityCursor(std.fm* self, std.fy* right)
    {
        return self;
    }

    /// <summary>
    /// Pass-through: nothing is read or written through value, so any pointer, null included, comes
    /// back as given.
    /// </summary>
    internal static unsafe sbyte** IdentityBytePointerRef(sbyte** value)
    {
        return value;
    }

    internal static unsafe void ClearBytePointer(std.fm* self, sbyte** pointer)
    {
    }

    internal static unsafe sbyte* IdentityBytePointer(sbyte* pointer)
    {
        return pointer;
    }

    /// <summary>
    /// Copies one 8-byte value from source into pointer. Only the destination is tested: with a
    /// null pointer nothing is read or written, so source is then never dereferenced; otherwise
    /// source must address a readable 8-byte slot.
    /// </summary>
    internal static unsafe void CopyBytePointer(std.fm* self, sbyte** pointer, sbyte** source)
    {
        if (pointer != null)
            *(long*)pointer = *(long*)source;
    }

    /// <summary>
    /// Same address in, same address out; no field offset is applied.
    /// </summary>
    internal static unsafe std.fc._Bxty* IdentityBlockPointer(std.fc._Bxty* self)
    {
        return self;
    }

    internal static unsafe std.fy* IdentityArgCursor(std.fy* argument)
    {
        return argument;
    }

    internal static unsafe void ClearArgBytePointer(std.fy* allocator, sbyte** pointer)
    {
    }

    /// <summary>
    /// Pass-through of the slot address, with no dereference.
    /// </summary>
    internal static unsafe sbyte** IdentityArgBytePointerRef(sbyte** argument)
    {
        return argument;
    }

    /// <summary>
    /// Same 8-byte copy as CopyBytePointer, guarded only on the destination; the allocator argument
    /// takes no part in the copy.
    /// </summary>
    internal static unsafe void CopyArgBytePointer(std.fy* allocator, sbyte** pointer, sbyte** source)
    {
        if (pointer != null)
            *(long*)pointer = *(long*)source;
    }

    /// <summary>
    /// Result depends only on self, so chained calls keep referring to the left operand.
    /// </summary>
    internal static unsafe std.fm* IdentityCursorPair(std.fm* self, std.fm* right)
    {
        return self;
    }

    internal static unsafe void ClearArgSlot(std.fy* self, sbyte** pointer)
    {
    }

    /// <summary>
    /// Same guarded 8-byte copy as the other Copy* helpers; self is not consulted.
    /// </summary>
    internal static unsafe void CopyArgSlot(std.fy* self, sbyte** pointer, sbyte** source)
    {
        if (pointer != null)
            *(long*)pointer = *(long*)source;
    }

    /// <summary>
    /// Uses an explicit cast inside try rather than a type test. A null input passes the cast and
    /// returns null, an object of a derived type returns as itself, and any other type raises
    /// InvalidCastException, which is swallowed. Callers therefore see null both for null input and
    /// for a wrong type and cannot tell them apart.
    /// </summary>
    internal static OmneoDanteNode TryCastDanteNode(object objectToConvert)
    {
        // Starting at null is what makes the swallowed-exception path return null.
        OmneoDanteNode result = null;
        try
        {
            result = (OmneoDanteNode)objectToConvert;
        }
        catch (InvalidCastException)
        {
        }
        return result;
    }

    /// <summary>
    /// The first 8 bytes at self hold the IntPtr of a GCHandle written by AllocateNodeHandle;
    /// turning it back into a GCHandle and reading Target yields the stored handler. Call only
    /// between AllocateNodeHandle and FreeNodeHandle: after FreeNodeHandle the slot is zero, and
    /// converting a zero IntPtr to GCHandle throws InvalidOperationException. A handle allocated
    /// over null returns null here.
    /// </summary>
    [System.Security.SecuritySafeCritical]
    internal static unsafe OmneoDanteNodeEventHandler GetNodeEventHandler(DanteNodeHandle* self)
    {
        // The whole 8-byte slot is read so the full pointer-sized handle value is recovered.
        var target = new IntPtr(*(long*)self);
        var handle = (GCHandle)target;
        return (OmneoDanteNodeEventHandler)handle.Target;
    }

    /// <summary>
    /// Retargets the existing handle in place instead of allocating a new one. GCHandle is a
    /// struct, but its Target setter writes into the runtime's handle table entry, so the change is
    /// seen by every later GetNodeEventHandler on the same slot even though the slot bytes stay the
    /// same. The same zero-slot precondition as the getter applies.
    /// </summary>
    [System.Security.SecurityCritical]
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe DanteNodeHandle* SetNodeEventHandler(DanteNodeHandle* self, OmneoDanteNodeEventHandler value)
    {
        var target = new IntPtr(*(long*)self);
        var handle = (GCHandle)target;
        handle.Target = value;
        // Returning self lets native-style callers chain assignments.
        return self;
    }

    /// <summary>
    /// Releases the handle so the handler is no longer kept alive by it, then zeroes the slot. The
    /// zeroing matters: any later Get, Set or Free on the slot fails with InvalidOperationException
    /// on the zero handle instead of touching a released handle entry that the runtime may have
    /// handed out again. Free each allocation exactly once.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    [System.Security.SecurityCritical]
    internal static unsafe void FreeNodeHandle(DanteNodeHandle* self)
    {
        var target = new IntPtr(*(long*)self);
        var handle = (GCHandle)target;
        handle.Free();
        *(long*)self = 0L;
    }

    /// <summary>
    /// Creates a Normal GCHandle, which keeps value reachable until FreeNodeHandle runs, and stores
    /// its pointer value into the 8-byte slot. The slot is overwritten without looking at its old
    /// content, so a slot that still holds a live handle must be freed first or that handle can no
    /// longer be reached from it. A null value is accepted.
    /// </summary>
    internal static unsafe DanteNodeHandle* AllocateNodeHandle(DanteNodeHandle* self, OmneoDanteNodeEventHandler value)
    {
        var pointer = (IntPtr)GCHandle.Alloc(value);
        *(long*)self = (long)pointer.ToPointer();
        return self;
    }

    /// <summary>
    /// Result depends only on self; other has no effect.
    /// </summary>
    internal static unsafe std.UnicastDeviceAllocatorView* IdentityJqCursor(std.UnicastDeviceAllocatorView* self, std.UnicastDeviceAllocatorView* other)
    {
        return self;
    }

    internal static unsafe std.SubdomainAllocatorView* IdentityJwCursor(std.SubdomainAllocatorView* self, std.SubdomainAllocatorView* other)
    {
        return self;
    }

    /// <summary>
    /// Always reports false whatever self points to; MarshalAs U1 makes the bool cross to native
    /// callers as a single byte.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsDiagnosticsReady(IOmneoDiagnostics* self)
    {
        return false;
    }

    internal static unsafe void ReleaseDiagnostics(IOmneoDiagnostics* self)
    {
    }

    internal static unsafe void ResetDiagnostics(IOmneoDiagnostics* self)
    {
    }

    /// <summary>
    /// Result depends only on self.
    /// </summary>
    internal static unsafe std.PortStateAllocatorView* IdentityKcCursor(std.PortStateAllocatorView* self, std.PortStateAllocatorView* other)
    {
        return self;
    }

    /// <summary>
    /// Same GCHandle-in-a-slot scheme as GetNodeEventHandler, for an AppDomain: valid only between
    /// AllocateAppDomainHandle and FreeAppDomainHandle, and a zero slot throws
    /// InvalidOperationException on conversion.
    /// </summary>
    [System.Security.SecuritySafeCritical]
    internal static unsafe AppDomain GetAppDomainFromHandle(AppDomainHandle* self)
    {
        var target = new IntPtr(*(long*)self);
        var handle = (GCHandle)target;
        return (AppDomain)handle.Target;
    }

    /// <summary>
    /// Retargets the existing handle's table entry, so the slot value stays the same while Get
    /// returns the new AppDomain.
    /// </summary>
    [System.Security.SecurityCritical]
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe AppDomainHandle* SetAppDomainInHandle(AppDomainHandle* self, AppDomain value)
    {
        var target = new IntPtr(*(long*)self);
        var handle = (GCHandle)target;
        handle.Target = value;
        return self;
    }

    /// <summary>
    /// Frees then zeroes, so reuse of the slot after release fails fast on a zero handle; free once
    /// per allocation.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    [System.Security.SecurityCritical]
    internal static unsafe void FreeAppDomainHandle(AppDomainHandle* self)
    {
        var target = new IntPtr(*(long*)self);
        var handle = (GCHandle)target;
        handle.Free();
        *(long*)self = 0L;
    }

    /// <summary>
    /// Stores a new Normal handle over whatever the slot held, so free any live handle in the slot
    /// first.
    /// </summary>
    internal static unsafe AppDomainHandle* AllocateAppDomainHandle(AppDomainHandle* self, AppDomain value)
    {
        var pointer = (IntPtr)GCHandle.Alloc(value);
        *(long*)self = (long)pointer.ToPointer();
        return self;
    }

    /// <summary>
    /// Begin and End both reinterpret self with no offset, so they return the same address and a
    /// range built from them is empty-looking by construction.
    /// </summary>
    internal static unsafe RstpPortStateInformation** GetPortStateBegin(std.kg* self)
    {
        return (RstpPortStateInformation**)self;
    }

    internal static unsafe RstpPortStateInformation** GetPortStateEnd(std.kg* self)
    {
        return (RstpPortStateInformation**)self;
    }

    /// <summary>
    /// Blocks A to D all return the self address under another type; no member offset is applied,
    /// so they alias one another.
    /// </summary>
    internal static unsafe std.kb* GetPortStateBlockA(std.kg* self)
    {
        return (std.kb*)self;
    }

    internal static unsafe std.kb* GetPortStateBlockB(std.kg* self)
    {
        return (std.kb*)self;
    }

    internal static unsafe std.PortStateAllocator* GetPortStateBlockC(std.kg* self)
    {
        return (std.PortStateAllocator*)self;
    }

    internal static unsafe std.PortStateAllocator* GetPortStateBlockD(std.kg* self)
    {
        return (std.PortStateAllocator*)self;
    }

    internal static unsafe void AssignPortStateCursor(std.kg* self, std.kg* right)
    {
    }

    internal static unsafe void ClearPortStateCursor(std.kg* self)
    {
    }

    internal static unsafe void AttachPortStateAllocator(std.kg* self, std.PortStateAllocator* allocator)
    {
    }

    internal static unsafe void DetachPortStateAllocator(std.kg* self, std.PortStateAllocator* allocator)
    {
    }

    /// <summary>
    /// The Kf getters, A to D for both block and allocator types, all return the self address
    /// unchanged.
    /// </summary>
    internal static unsafe std.kb* GetKfBlockA(std.kf* self)
    {
        return (std.kb*)self;
    }

    internal static unsafe std.kb* GetKfBlockB(std.kf* self)
    {
        return (std.kb*)self;
    }

    internal static unsafe std.kb* GetKfBlockC(std.kf* self)
    {
        return (std.kb*)self;
    }

    internal static unsafe std.kb* GetKfBlockD(std.kf* self)
    {
        return (std.kb*)self;
    }

    internal static unsafe std.PortStateAllocator* GetKfAllocatorA(std.kf* self)
    {
        return (std.PortStateAllocator*)self;
    }

    internal static unsafe std.PortStateAllocator* GetKfAllocatorB(std.kf* self)
    {
        return (std.PortStateAllocator*)self;
    }

    internal static unsafe std.PortStateAllocator* GetKfAllocatorC(std.kf* self)
    {
        return (std.PortStateAllocator*)self;
    }

    internal static unsafe std.PortStateAllocator* GetKfAllocatorD(std.kf* self)
    {
        return (std.PortStateAllocator*)self;
    }

    /// <summary>
    /// 768614336404564650 × 24 = 18446744073709551600, the largest multiple of 24 not above
    /// UInt64.MaxValue (18446744073709551615), so count × 24 cannot overflow for any count up to
    /// this bound; the tag argument does not change it.
    /// </summary>
    internal static unsafe ulong MaxPortStateCount(std.PortStateAllocator* self, std.NullAllocatorTag tag)
    {
        return 768614336404564650ul;
    }

    /// <summary>
    /// Forwards pointer, count and a 24-byte element size to fli. The 24 matches the size given to
    /// flh by the allocate overloads and the stride used by GetPortStateAt, so the three must
    /// change together.
    /// </summary>
    internal static unsafe void DeallocatePortStates(std.PortStateAllocator* self, RstpPortStateInformation* pointer, ulong count)
    {
        fli((void*)pointer, count, 24ul);
    }

    /// <summary>
    /// Both overloads pass the same count, element size 24 and true to flh; hint and tag do not
    /// affect the call.
    /// </summary>
    internal static unsafe RstpPortStateInformation* AllocatePortStates(std.PortStateAllocator* self, ulong count, void* hint, std.NullAllocatorTag tag)
    {
        return (RstpPortStateInformation*)flh(count, 24ul, true);
    }

    internal static unsafe RstpPortStateInformation* AllocatePortStates(std.PortStateAllocator* self, ulong count)
    {
        return (RstpPortStateInformation*)flh(count, 24ul, true);
    }

    /// <summary>
    /// The Kd identity variants all return self; the right operand plays no part.
    /// </summary>
    internal static unsafe std.PortStateAllocator* IdentityKdCursor(std.PortStateAllocator* self, std.PortStateAllocator* right)
    {
        return self;
    }

    internal static unsafe std.PortStateAllocator* IdentityKdCursorB(std.PortStateAllocator* self, std.PortStateAllocator* right)
    {
        return self;
    }

    internal static unsafe std.PortStateAllocator* IdentityKdCursorC(std.PortStateAllocator* self, std.PortStateAllocator* right)
    {
        return self;
    }

    /// <summary>
    /// Assignment returns self without copying anything from right, so the left operand keeps its
    /// content.
    /// </summary>
    internal static unsafe std.PortStateAllocator* AssignKdCursor(std.PortStateAllocator* self, std.PortStateAllocator* right)
    {
        return self;
    }

    internal static unsafe std.PortStateAllocator* AssignKdCursor(std.PortStateAllocator* self)
    {
        return self;
    }

    /// <summary>
    /// Returns the element pointer it was given; the allocator pointer does not change it.
    /// </summary>
    internal static unsafe RstpPortStateInformation* PortStateValue(std.PortStateAllocator* self, RstpPortStateInformation* value)
    {
        return value;
    }

    internal static unsafe RstpPortStateInformation* PortStateValueAlt(std.PortStateAllocator* self, RstpPortStateInformation* value)
    {
        return value;
    }

    /// <summary>
    /// Returns result rather than self, so the caller-supplied output pointer is what comes back.
    /// </summary>
    internal static unsafe std.PortStateAllocator* SelectKdCursor(std.PortStateAllocator* self, std.PortStateAllocator* result, std.NullAllocatorTag tag)
    {
        return result;
    }

    internal static unsafe void NoOpPortStateRange(std.NativeRecord24Bytes06* self, RstpPortStateInformation* first, RstpPortStateInformation* last)
    {
    }

    internal static unsafe void ClearPortStateRange(std.NativeRecord24Bytes06* self, RstpPortStateInformation* first, RstpPortStateInformation* last)
    {
    }

    /// <summary>
    /// Forwards self, the output pointer, the insert position (passed by value), count and value to
    /// guk, then returns the same result pointer, so the caller reads whatever guk left there.
    /// </summary>
    internal static unsafe std.PortStateIterator* InsertPortStates(std.NativeRecord24Bytes06* self, std.PortStateIterator* result, std.PortStateConstIterator where, ulong count, RstpPortStateInformation* value)
    {
        guk(self, result, where, count, value);
        return result;
    }

    /// <summary>
    /// Single-element insert expressed as count 1, so it shares guk with InsertPortStates.
    /// </summary>
    internal static unsafe std.PortStateIterator* InsertPortState(std.NativeRecord24Bytes06* self, std.PortStateIterator* result, std.PortStateConstIterator where, RstpPortStateInformation* value)
    {
        guk(self, result, where, 1ul, value);
        return result;
    }

    /// <summary>
    /// The container record keeps its head element address in its first 8 bytes; a record whose
    /// head is zero yields a null element pointer.
    /// </summary>
    internal static unsafe RstpPortStateInformation* GetPortStateHead(std.NativeRecord24Bytes06* self)
    {
        return (RstpPortStateInformation*)*(long*)self;
    }

    internal static unsafe RstpPortStateInformation* GetPortStateHeadAlt(std.NativeRecord24Bytes06* self)
    {
        return (RstpPortStateInformation*)*(long*)self;
    }

    /// <summary>
    /// Byte offset is position × 24 added to the head address: with head 0x1000 and position 3 the
    /// result is 0x1000 + 72 = 0x1048. No bounds check is made, so position must be below the
    /// element count for the result to address a real element.
    /// </summary>
    internal static unsafe RstpPortStateInformation* GetPortStateAt(std.NativeRecord24Bytes06* self, ulong position)
    {
        return (RstpPortStateInformation*)((long)(position * 24ul) + *(long*)self);
    }

    /// <summary>
    /// Identical arithmetic to GetPortStateAt.
    /// </summary>
    internal static unsafe RstpPortStateInformation* GetPortStateAtAlt(std.NativeRecord24Bytes06* self, ulong position)
    {
        return (RstpPortStateInformation*)((long)(position * 24ul) + *(long*)self);
    }

    /// <summary>
    /// Hands back the caller-supplied result pointer untouched.
    /// </summary>
    internal static unsafe std.PortStateAllocatorView* SelectKcCursor(std.NativeRecord24Bytes06* self, std.PortStateAllocatorView* result)
    {
        return result;
    }

    /// <summary>
    /// Same bound as MaxPortStateCount, keeping count × 24 within a ulong.
    /// </summary>
    internal static unsafe ulong MaxPortStateCountKi(std.NativeRecord24Bytes06* self)
    {
        return 768614336404564650ul;
    }

    /// <summary>
    /// Delegates filling of result to gvp and returns the same pointer.
    /// </summary>
    internal static unsafe std.NativeRecord8Bytes14* ReturnKjCursor(std.NativeRecord24Bytes06* self, std.NativeRecord8Bytes14* result)
    {
        gvp(self, result);
        return result;
    }

    /// <summary>
    /// Delegates to gvq with the same output pointer and returns it.
    /// </summary>
    internal static unsafe std.NativeRecord8Bytes14* ReturnKjCursorAlt(std.NativeRecord24Bytes06* self, std.NativeRecord8Bytes14* result)
    {
        gvq(self, result);
        return result;
    }

    /// <summary>
    /// Delegates to gvs and returns the output pointer.
    /// </summary>
    internal static unsafe std.PortStateConstIterator* ReturnJgCursor(std.NativeRecord24Bytes06* self, std.PortStateConstIterator* result)
    {
        gvs(self, result);
        return result;
    }

    /// <summary>
    /// Goes through CopyHeadToJg, so result ends up holding the head element address.
    /// </summary>
    internal static unsafe std.PortStateConstIterator* ReturnJgCursorAlt(std.NativeRecord24Bytes06* self, std.PortStateConstIterator* result)
    {
        CopyHeadToJg(self, result);
        return result;
    }

    /// <summary>
    /// Copies the record's head address into the iterator's 8 bytes, so the iterator refers to
    /// element 0; for a zero head the iterator holds null.
    /// </summary>
    internal static unsafe std.PortStateConstIterator* CopyHeadToJg(std.NativeRecord24Bytes06* self, std.PortStateConstIterator* result)
    {
        *(long*)result = *(long*)self;
        return result;
    }

    /// <summary>
    /// Same head copy for the mutable iterator type.
    /// </summary>
    internal static unsafe std.PortStateIterator* CopyHeadToJh(std.NativeRecord24Bytes06* self, std.PortStateIterator* result)
    {
        *(long*)result = *(long*)self;
        return result;
    }

    /// <summary>
    /// Release of the record's storage is handed wholly to gul.
    /// </summary>
    internal static unsafe void ReleaseKiStorage(std.NativeRecord24Bytes06* self)
    {
        gul(self);
    }

    /// <summary>
    /// Single-value insert routed to hfr rather than guk; returns the output pointer.
    /// </summary>
    internal static unsafe std.PortStateIterator* InsertPortStateAlt(std.NativeRecord24Bytes06* self, std.PortStateIterator* result, std.PortStateConstIterator where, RstpPortStateInformation* value)
    {
        hfr(self, result, where, value);
        return result;
    }

    /// <summary>
    /// Same 24-byte bound as the PortStateAllocator functions, so counts are limited identically on
    /// both allocator paths.
    /// </summary>
    internal static unsafe ulong MaxKcCount(std.PortStateAllocatorView* self)
    {
        return 768614336404564650ul;
    }

    /// <summary>
    /// Uses the same flh arguments as AllocatePortStates, so memory from either path has the same
    /// element size.
    /// </summary>
    internal static unsafe RstpPortStateInformation* AllocateKcStates(std.PortStateAllocatorView* self, ulong count, void* hint)
    {
        return (RstpPortStateInformation*)flh(count, 24ul, true);
    }

    internal static unsafe RstpPortStateInformation* AllocateKcStates(std.PortStateAllocatorView* self, ulong count)
    {
        return (RstpPortStateInformation*)flh(count, 24ul, true);
    }

    /// <summary>
    /// Releases through fli with the 24-byte size that matches AllocateKcStates.
    /// </summary>
    internal static unsafe void DeallocateKcStates(std.PortStateAllocatorView* self, RstpPortStateInformation* pointer, ulong count)
    {
        fli((void*)pointer, count, 24ul);
    }

    /// <summary>
    /// Returns self; other leaves no mark on it.
    /// </summary>
    internal static unsafe std.PortStateAllocatorView* AssignKcCursor(std.PortStateAllocatorView* self, std.PortStateAllocatorView* other)
    {
        return self;
    }

    internal static unsafe std.PortStateAllocatorView* AssignKcCursor(std.PortStateAllocatorView* self)
    {
        return self;
    }

    /// <summary>
    /// Pass-through of the element pointer.
    /// </summary>
    internal static unsafe RstpPortStateInformation* KcStateValue(std.PortStateAllocatorView* self, RstpPortStateInformation* value)
    {
        return value;
    }

    internal static unsafe RstpPortStateInformation* KcStateValueAlt(std.PortStateAllocatorView* self, RstpPortStateInformation* value)
    {
        return value;
    }

    /// <summary>
    /// Both block getters return the self address as a SubdomainItem** with no offset.
    /// </summary>
    internal static unsafe SubdomainItem** GetSubdomainBlock(std.ka* self)
    {
        return (SubdomainItem**)self;
    }

    internal static unsafe SubdomainItem** GetSubdomainBlockAlt(std.ka* self)
    {
        return (SubdomainItem**)self;
    }

    /// <summary>
    /// The four Ka getters alias self under other types, with no member offset.
    /// </summary>
    internal static unsafe std.jv* GetKaCursorA(std.ka* self)
    {
        return (std.jv*)self;
    }

    internal static unsafe std.jv* GetKaCursorB(std.ka* self)
    {
        return (std.jv*)self;
    }

    internal static unsafe std.SubdomainAllocator* GetKaCursorC(std.ka* self)
    {
        return (std.SubdomainAllocator*)self;
    }

    internal static unsafe std.SubdomainAllocator* GetKaCursorD(std.ka* self)
    {
        return (std.SubdomainAllocator*)self;
    }

    internal static unsafe void AssignKaCursor(std.ka* self, std.ka* right)
    {
    }

    internal static unsafe void ClearKaCursor(std.ka* self)
    {
    }

    internal static unsafe void AttachKaAllocator(std.ka* self, std.SubdomainAllocator* allocator)
    {
    }

    internal static unsafe void DetachKaAllocator(std.ka* self, std.SubdomainAllocator* allocator)
    {
    }

    /// <summary>
    /// All Jz cursor and allocator getters return the self address unchanged.
    /// </summary>
    internal static unsafe std.jv* GetJzCursorA(std.jz* self)
    {
        return (std.jv*)self;
    }

    internal static unsafe std.jv* GetJzCursorB(std.jz* self)
    {
        return (std.jv*)self;
    }

    internal static unsafe std.jv* GetJzCursorC(std.jz* self)
    {
        return (std.jv*)self;
    }

    internal static unsafe std.jv* GetJzCursorD(std.jz* self)
    {
        return (std.jv*)self;
    }

    internal static unsafe std.SubdomainAllocator* GetJzAllocatorA(std.jz* self)
    {
        return (std.SubdomainAllocator*)self;
    }

    internal static unsafe std.SubdomainAllocator* GetJzAllocatorB(std.jz* self)
    {
        return (std.SubdomainAllocator*)self;
    }

    internal static unsafe std.SubdomainAllocator* GetJzAllocatorC(std.jz* self)
    {
        return (std.SubdomainAllocator*)self;
    }

    internal static unsafe std.SubdomainAllocator* GetJzAllocatorD(std.jz* self)
    {
        return (std.SubdomainAllocator*)self;
    }

    /// <summary>
    /// 288230376151711743 × 64 = 18446744073709551552, the largest multiple of 64 not above
    /// UInt64.MaxValue; it equals 2^58 − 1, so count × 64 fits in a ulong for every count up to it.
    /// </summary>
    internal static unsafe ulong MaxSubdomainCount(std.SubdomainAllocator* self, std.NullAllocatorTag tag)
    {
        return 288230376151711743ul;
    }

    /// <summary>
    /// The 64-byte size here must stay in step with AllocateSubdomains and the stride in
    /// GetSubdomainAt.
    /// </summary>
    internal static unsafe void DeallocateSubdomains(std.SubdomainAllocator* self, SubdomainItem* pointer, ulong count)
    {
        fli((void*)pointer, count, 64ul);
    }

    /// <summary>
    /// Both overloads call flh with count, element size 64 and true; hint and tag have no effect.
    /// </summary>
    internal static unsafe SubdomainItem* AllocateSubdomains(std.SubdomainAllocator* self, ulong count, void* hint, std.NullAllocatorTag tag)
    {
        return (SubdomainItem*)flh(count, 64ul, true);
    }

    internal static unsafe SubdomainItem* AllocateSubdomains(std.SubdomainAllocator* self, ulong count)
    {
        return (SubdomainItem*)flh(count, 64ul, true);
    }

    /// <summary>
    /// The Jx identity variants return self; right takes no part.
    /// </summary>
    internal static unsafe std.SubdomainAllocator* IdentityJxCursor(std.SubdomainAllocator* self, std.SubdomainAllocator* right)
    {
        return self;
    }

    internal static unsafe std.SubdomainAllocator* IdentityJxCursorB(std.SubdomainAllocator* self, std.SubdomainAllocator* right)
    {
        return self;
    }

    internal static unsafe std.SubdomainAllocator* IdentityJxCursorC(std.SubdomainAllocator* self, std.SubdomainAllocator* right)
    {
        return self;
    }

    /// <summary>
    /// Returns self without copying from right.
    /// </summary>
    internal static unsafe std.SubdomainAllocator* AssignJxCursor(std.SubdomainAllocator* self, std.SubdomainAllocator* right)
    {
        return self;
    }

    internal static unsafe std.SubdomainAllocator* AssignJxCursor(std.SubdomainAllocator* self)
    {
        return self;
    }

    internal static unsafe SubdomainItem* SubdomainValue(std.SubdomainAllocator* self, SubdomainItem* value)
    {
        return value;
    }

    internal static unsafe SubdomainItem* SubdomainValueAlt(std.SubdomainAllocator* self, SubdomainItem* value)
    {
        return value;
    }

    /// <summary>
    /// Returns the caller-supplied result, not self.
    /// </summary>
    internal static unsafe std.SubdomainAllocator* SelectJxCursor(std.SubdomainAllocator* self, std.SubdomainAllocator* result, std.NullAllocatorTag tag)
    {
        return result;
    }

    internal static unsafe void NoOpSubdomainRange(std.NativeRecord24Bytes07* self, SubdomainItem* first, SubdomainItem* last)
    {
    }

    /// <summary>
    /// Forwards the insert to gxf with the position by value and returns the caller's output
    /// pointer.
    /// </summary>
    internal static unsafe std.SubdomainIterator* InsertSubdomains(std.NativeRecord24Bytes07* self, std.SubdomainIterator* result, std.SubdomainConstIterator where, ulong count, SubdomainItem* value)
    {
        gxf(self, result, where, count, value);
        return result;
    }

    /// <summary>
    /// Single insert as count 1 through the same gxf path.
    /// </summary>
    internal static unsafe std.SubdomainIterator* InsertSubdomain(std.NativeRecord24Bytes07* self, std.SubdomainIterator* result, std.SubdomainConstIterator where, SubdomainItem* value)
    {
        gxf(self, result, where, 1ul, value);
        return result;
    }

    /// <summary>
    /// Reads the head element address from the record's first 8 bytes.
    /// </summary>
    internal static unsafe SubdomainItem* GetSubdomainHead(std.NativeRecord24Bytes07* self)
    {
        return (SubdomainItem*)*(long*)self;
    }

    internal static unsafe SubdomainItem* GetSubdomainHeadAlt(std.NativeRecord24Bytes07* self)
    {
        return (SubdomainItem*)*(long*)self;
    }

    /// <summary>
    /// Offset is position × 64 from the head: position 2 with head 0x2000 gives 0x2000 + 128 =
    /// 0x2080. Unchecked, so position must lie inside the array.
    /// </summary>
    internal static unsafe SubdomainItem* GetSubdomainAt(std.NativeRecord24Bytes07* self, ulong position)
    {
        return (SubdomainItem*)((long)(position * 64ul) + *(long*)self);
    }

    internal static unsafe SubdomainItem* GetSubdomainAtAlt(std.NativeRecord24Bytes07* self, ulong position)
    {
        return (SubdomainItem*)((long)(position * 64ul) + *(long*)self);
    }

    /// <summary>
    /// Returns result untouched.
    /// </summary>
    internal static unsafe std.SubdomainAllocatorView* ReturnJwCursor(std.NativeRecord24Bytes07* self, std.SubdomainAllocatorView* result)
    {
        return result;
    }

    /// <summary>
    /// Same 64-byte-stride bound as MaxSubdomainCount.
    /// </summary>
    internal static unsafe ulong MaxSubdomainCountKm(std.NativeRecord24Bytes07* self)
    {
        return 288230376151711743ul;
    }

    /// <summary>
    /// Delegates to gyk and returns the output pointer.
    /// </summary>
    internal static unsafe std.NativeRecord8Bytes15* ReturnKnCursor(std.NativeRecord24Bytes07* self, std.NativeRecord8Bytes15* result)
    {
        gyk(self, result);
        return result;
    }

    /// <summary>
    /// Delegates to gyl and returns the output pointer.
    /// </summary>
    internal static unsafe std.NativeRecord8Bytes15* ReturnKnCursorAlt(std.NativeRecord24Bytes07* self, std.NativeRecord8Bytes15* result)
    {
        gyl(self, result);
        return result;
    }

    /// <summary>
    /// Delegates to gyn and returns the output pointer.
    /// </summary>
    internal static unsafe std.SubdomainConstIterator* ReturnJjCursor(std.NativeRecord24Bytes07* self, std.SubdomainConstIterator* result)
    {
        gyn(self, result);
        return result;
    }

    /// <summary>
    /// Routes through CopyHeadToJj, so result holds the head address.
    /// </summary>
    internal static unsafe std.SubdomainConstIterator* ReturnJjCursorAlt(std.NativeRecord24Bytes07* self, std.SubdomainConstIterator* result)
    {
        CopyHeadToJj(self, result);
        return result;
    }

    /// <summary>
    /// Copies the head address into the iterator, pointing it at element 0, or at null when the
    /// head is zero.
    /// </summary>
    internal static unsafe std.SubdomainConstIterator* CopyHeadToJj(std.NativeRecord24Bytes07* self, std.SubdomainConstIterator* result)
    {
        *(long*)result = *(long*)self;
        return result;
    }

    /// <summary>
    /// Same head copy for the mutable iterator.
    /// </summary>
    internal static unsafe std.SubdomainIterator* CopyHeadToJk(std.NativeRecord24Bytes07* self, std.SubdomainIterator* result)
    {
        *(long*)result = *(long*)self;
        return result;
    }

    /// <summary>
    /// Storage release is delegated to gxg.
    /// </summary>
    internal static unsafe void ReleaseKmStorage(std.NativeRecord24Bytes07* self)
    {
        gxg(self);
    }

    /// <summary>
    /// Single-value insert routed to hhc; returns the output pointer.
    /// </summary>
    internal static unsafe std.SubdomainIterator* InsertSubdomainAlt(std.NativeRecord24Bytes07* self, std.SubdomainIterator* result, std.SubdomainConstIterator where, SubdomainItem* value)
    {
        hhc(self, result, where, value);
        return result;
    }

    /// <summary>
    /// Same 64-byte bound used by the other subdomain allocators.
    /// </summary>
    internal static unsafe ulong MaxJwCount(std.SubdomainAllocatorView* self)
    {
        return 288230376151711743ul;
    }

    /// <summary>
    /// Same flh call as AllocateSubdomains, so both paths yield 64-byte elements.
    /// </summary>
    internal static unsafe SubdomainItem* AllocateJwItems(std.SubdomainAllocatorView* self, ulong count, void* hint)
    {
        return (SubdomainItem*)flh(count, 64ul, true);
    }

    internal static unsafe SubdomainItem* AllocateJwItems(std.SubdomainAllocatorView* self, ulong count)
    {
        return (SubdomainItem*)flh(count, 64ul, true);
    }

    /// <summary>
    /// Releases with the matching 64-byte size.
    /// </summary>
    internal static unsafe void DeallocateJwItems(std.SubdomainAllocatorView* self, SubdomainItem* pointer, ulong count)
    {
        fli((void*)pointer, count, 64ul);
    }

    internal static unsafe std.SubdomainAllocatorView* AssignJwCursor(std.SubdomainAllocatorView* self, std.SubdomainAllocatorView* other)
    {
        return self;
    }

    internal static unsafe std.SubdomainAllocatorView* AssignJwCursor(std.SubdomainAllocatorView* self)
    {
        return self;
    }

    /// <summary>
    /// Pass-through of the element pointer.
    /// </summary>
    internal static unsafe SubdomainItem* JwItemValue(std.SubdomainAllocatorView* self, SubdomainItem* value)
    {
        return value;
    }

    internal static unsafe SubdomainItem* JwItemValueAlt(std.SubdomainAllocatorView* self, SubdomainItem* value)
    {
        return value;
    }

    /// <summary>
    /// Both device-block getters return self as an element-pointer slot address with no offset.
    /// </summary>
    internal static unsafe ArniRedundantUnicastDevice** GetJuDeviceBlock(std.ju* self)
    {
        return (ArniRedundantUnicastDevice**)self;
    }

    internal static unsafe ArniRedundantUnicastDevice** GetJuDeviceBlockAlt(std.ju* self)
    {
        return (ArniRedundantUnicastDevice**)self;
    }

    /// <summary>
    /// The four Ju getters alias the self address under other types.
    /// </summary>
    internal static unsafe std.jp* GetJuCursorA(std.ju* self)
    {
        return (std.jp*)self;
    }

    internal static unsafe std.jp* GetJuCursorB(std.ju* self)
    {
        return (std.jp*)self;
    }

    internal static unsafe std.UnicastDeviceAllocator* GetJuCursorC(std.ju* self)
    {
        return (std.UnicastDeviceAllocator*)self;
    }

    internal static unsafe std.UnicastDeviceAllocator* GetJuCursorD(std.ju* self)
    {
        return (std.UnicastDeviceAllocator*)self;
    }

    internal static unsafe void AssignJuCursor(std.ju* self, std.ju* right)
    {
    }

    internal static unsafe void ClearJuCursor(std.ju* self)
    {
    }

    internal static unsafe void AttachJuAllocator(std.ju* self, std.UnicastDeviceAllocator* allocator)
    {
    }

    internal static unsafe void DetachJuAllocator(std.ju* self, std.UnicastDeviceAllocator* allocator)
    {
    }

    internal static unsafe void NoOpDeviceRange(std.NativeRecord24Bytes01* self, ArniRedundantUnicastDevice* first, ArniRedundantUnicastDevice* last)
    {
    }

    /// <summary>
    /// Forwards the multi-element insert to gzq and returns the caller's output pointer.
    /// </summary>
    internal static unsafe std.UnicastDeviceIterator* InsertDevices(std.NativeRecord24Bytes01* self, std.UnicastDeviceIterator* result, std.UnicastDeviceConstIterator where, ulong count, ArniRedundantUnicastDevice* value)
    {
        gzq(self, result, where, count, value);
        return result;
    }

    /// <summary>
    /// Single insert as count 1 through gzq.
    /// </summary>
    internal static unsafe std.UnicastDeviceIterator* InsertDevice(std.NativeRecord24Bytes01* self, std.UnicastDeviceIterator* result, std.UnicastDeviceConstIterator where, ArniRedundantUnicastDevice* value)
    {
        gzq(self, result, where, 1ul, value);
        return result;
    }

    /// <summary>
    /// Head device address is read from the record's first 8 bytes.
    /// </summary>
    internal static unsafe ArniRedundantUnicastDevice* GetDeviceHead(std.NativeRecord24Bytes01* self)
    {
        return (ArniRedundantUnicastDevice*)*(long*)self;
    }

    internal static unsafe ArniRedundantUnicastDevice* GetDeviceHeadAlt(std.NativeRecord24Bytes01* self)
    {
        return (ArniRedundantUnicastDevice*)*(long*)self;
    }

    /// <summary>
    /// Offset is position × 96 from the head: position 5 adds 480 bytes, so head 0x3000 gives
    /// 0x31E0. No bounds check is made.
    /// </summary>
    internal static unsafe ArniRedundantUnicastDevice* GetDeviceAt(std.NativeRecord24Bytes01* self, ulong position)
    {
        return (ArniRedundantUnicastDevice*)((long)(position * 96ul) + *(long*)self);
    }

    internal static unsafe ArniRedundantUnicastDevice* GetDeviceAtAlt(std.NativeRecord24Bytes01* self, ulong position)
    {
        return (ArniRedundantUnicastDevice*)((long)(position * 96ul) + *(long*)self);
    }

    /// <summary>
    /// Returns result untouched.
    /// </summary>
    internal static unsafe std.UnicastDeviceAllocatorView* ReturnJqCursor(std.NativeRecord24Bytes01* self, std.UnicastDeviceAllocatorView* result)
    {
        return result;
    }

    /// <summary>
    /// 192153584101141162 × 96 = 18446744073709551552, the largest multiple of 96 not above
    /// UInt64.MaxValue, so count × 96 cannot overflow up to this bound.
    /// </summary>
    internal static unsafe ulong MaxDeviceCount(std.NativeRecord24Bytes01* self)
    {
        return 192153584101141162ul;
    }

    /// <summary>
    /// Delegates to hav and returns the output pointer.
    /// </summary>
    internal static unsafe std.NativeRecord8Bytes10* ReturnKrCursor(std.NativeRecord24Bytes01* self, std.NativeRecord8Bytes10* result)
    {
        hav(self, result);
        return result;
    }

    /// <summary>
    /// Delegates to haw and returns the output pointer.
    /// </summary>
    internal static unsafe std.NativeRecord8Bytes10* ReturnKrCursorAlt(std.NativeRecord24Bytes01* self, std.NativeRecord8Bytes10* result)
    {
        haw(self, result);
        return result;
    }

    /// <summary>
    /// Delegates to hay and returns the output pointer.
    /// </summary>
    internal static unsafe std.UnicastDeviceConstIterator* ReturnJmCursor(std.NativeRecord24Bytes01* self, std.UnicastDeviceConstIterator* result)
    {
        hay(self, result);
        return result;
    }

    /// <summary>
    /// Goes through CopyHeadToJm, leaving the head address in result.
    /// </summary>
    internal static unsafe std.UnicastDeviceConstIterator* ReturnJmCursorAlt(std.NativeRecord24Bytes01* self, std.UnicastDeviceConstIterator* result)
    {
        CopyHeadToJm(self, result);
        return result;
    }

    /// <summary>
    /// Points the iterator at element 0 by copying the head address; a zero head gives a null
    /// iterator.
    /// </summary>
    internal static unsafe std.UnicastDeviceConstIterator* CopyHeadToJm(std.NativeRecord24Bytes01* self, std.UnicastDeviceConstIterator* result)
    {
        *(long*)result = *(long*)self;
        return result;
    }

    internal static unsafe std.UnicastDeviceIterator* CopyHeadToJn(std.NativeRecord24Bytes01* self, std.UnicastDeviceIterator* result)
    {
        *(long*)result = *(long*)self;
        return result;
    }

    /// <summary>
    /// Storage release is delegated to gzr.
    /// </summary>
    internal static unsafe void ReleaseKqStorage(std.NativeRecord24Bytes01* self)
    {
        gzr(self);
    }

    /// <summary>
    /// Single-value insert routed to hil; returns the output pointer.
    /// </summary>
    internal static unsafe std.UnicastDeviceIterator* InsertDeviceAlt(std.NativeRecord24Bytes01* self, std.UnicastDeviceIterator* result, std.UnicastDeviceConstIterator where, ArniRedundantUnicastDevice* value)
    {
        hil(self, result, where, value);
        return result;
    }

    /// <summary>
    /// All Jt cursor and allocator getters return the self address with no offset.
    /// </summary>
    internal static unsafe std.jp* GetJtCursorA(std.jt* self)
    {
        return (std.jp*)self;
    }

    internal static unsafe std.jp* GetJtCursorB(std.jt* self)
    {
        return (std.jp*)self;
    }

    internal static unsafe std.jp* GetJtCursorC(std.jt* self)
    {
        return (std.jp*)self;
    }

    internal static unsafe std.jp* GetJtCursorD(std.jt* self)
    {
        return (std.jp*)self;
    }

    internal static unsafe std.UnicastDeviceAllocator* GetJtAllocatorA(std.jt* self)
    {
        return (std.UnicastDeviceAllocator*)self;
    }

    internal static unsafe std.UnicastDeviceAllocator* GetJtAllocatorB(std.jt* self)
    {
        return (std.UnicastDeviceAllocator*)self;
    }

    internal static unsafe std.UnicastDeviceAllocator* GetJtAllocatorC(std.jt* self)
    {
        return (std.UnicastDeviceAllocator*)self;
    }

    internal static unsafe std.UnicastDeviceAllocator* GetJtAllocatorD(std.jt* self)
    {
        return (std.UnicastDeviceAllocator*)self;
    }

    /// <summary>
    /// Same 96-byte bound as MaxDeviceCount; the tag does not change it.
    /// </summary>
    internal static unsafe ulong MaxDeviceCountJr(std.UnicastDeviceAllocator* self, std.NullAllocatorTag tag)
    {
        return 192153584101141162ul;
    }

    /// <summary>
    /// The 96-byte size must match AllocateDevices and the stride in GetDeviceAt.
    /// </summary>
    internal static unsafe void DeallocateDevices(std.UnicastDeviceAllocator* self, ArniRedundantUnicastDevice* pointer, ulong count)
    {
        fli((void*)pointer, count, 96ul);
    }

    /// <summary>
    /// Both overloads call flh with count, 96 and true; hint and tag have no effect.
    /// </summary>
    internal static unsafe ArniRedundantUnicastDevice* AllocateDevices(std.UnicastDeviceAllocator* self, ulong count, void* hint, std.NullAllocatorTag tag)
    {
        return (ArniRedundantUnicastDevice*)flh(count, 96ul, true);
    }

    internal static unsafe ArniRedundantUnicastDevice* AllocateDevices(std.UnicastDeviceAllocator* self, ulong count)
    {
        return (ArniRedundantUnicastDevice*)flh(count, 96ul, true);
    }

    /// <summary>
    /// The Jr identity variants return self; right takes no part.
    /// </summary>
    internal static unsafe std.UnicastDeviceAllocator* IdentityJrCursor(std.UnicastDeviceAllocator* self, std.UnicastDeviceAllocator* right)
    {
        return self;
    }

    internal static unsafe std.UnicastDeviceAllocator* IdentityJrCursorB(std.UnicastDeviceAllocator* self, std.UnicastDeviceAllocator* right)
    {
        return self;
    }

    internal static unsafe std.UnicastDeviceAllocator* IdentityJrCursorC(std.UnicastDeviceAllocator* self, std.UnicastDeviceAllocator* right)
    {
        return self;
    }

    /// <summary>
    /// Returns self without copying from right.
    /// </summary>
    internal static unsafe std.UnicastDeviceAllocator* AssignJrCursor(std.UnicastDeviceAllocator* self, std.UnicastDeviceAllocator* right)
    {
        return self;
    }

    internal static unsafe std.UnicastDeviceAllocator* AssignJrCursor(std.UnicastDeviceAllocator* self)
    {
        return self;
    }

    internal static unsafe ArniRedundantUnicastDevice* DeviceValue(std.UnicastDeviceAllocator* self, ArniRedundantUnicastDevice* value)
    {
        return value;
    }

    internal static unsafe ArniRedundantUnicastDevice* DeviceValueAlt(std.UnicastDeviceAllocator* self, ArniRedundantUnicastDevice* value)
    {
        return value;
    }

    /// <summary>
    /// Returns the caller-supplied result, not self.
    /// </summary>
    internal static unsafe std.UnicastDeviceAllocator* SelectJrCursor(std.UnicastDeviceAllocator* self, std.UnicastDeviceAllocator* result, std.NullAllocatorTag tag)
    {
        return result;
    }

    internal static unsafe ulong MaxJqCount(std.UnicastDeviceAllocatorView* self)
    {
        return 192153584101141162ul;
    }

    /// <summary>
    /// Same flh call as AllocateDevices, so both allocator paths produce 96-byte elements.
    /// </summary>
    internal static unsafe ArniRedundantUnicastDevice* AllocateJqDevices(std.UnicastDeviceAllocatorView* self, ulong count, void* hint)
    {
        return (ArniRedundantUnicastDevice*)flh(count, 96ul, true);
    }

    internal static unsafe ArniRedundantUnicastDevice* AllocateJqDevices(std.UnicastDeviceAllocatorView* self, ulong count)
    {
        return (ArniRedundantUnicastDevice*)flh(count, 96ul, true);
    }

    /// <summary>
    /// Releases with the matching 96-byte size.
    /// </summary>
    internal static unsafe void DeallocateJqDevices(std.UnicastDeviceAllocatorView* self, ArniRedundantUnicastDevice* pointer, ulong count)
    {
        fli((void*)pointer, count, 96ul);
    }

    internal static unsafe std.UnicastDeviceAllocatorView* AssignJqCursor(std.UnicastDeviceAllocatorView* self, std.UnicastDeviceAllocatorView* other)
    {
        return self;
    }

    internal static unsafe std.UnicastDeviceAllocatorView* AssignJqCursor(std.UnicastDeviceAllocatorView* self)
    {
        return self;
    }

    internal static unsafe ArniRedundantUnicastDevice* JqDeviceValue(std.UnicastDeviceAllocatorView* self, ArniRedundantUnicastDevice* value)
    {
        return value;
    }

    internal static unsafe ArniRedundantUnicastDevice* JqDeviceValueAlt(std.UnicastDeviceAllocatorView* self, ArniRedundantUnicastDevice* value)
    {
        return value;
    }

    /// <summary>
    /// Element pass-throughs for all three families: each returns its argument with no dereference.
    /// </summary>
    internal static unsafe ArniRedundantUnicastDevice* IdentityDevice(ArniRedundantUnicastDevice* value)
    {
        return value;
    }

    internal static unsafe ArniRedundantUnicastDevice* IdentityDeviceAlt(ArniRedundantUnicastDevice* value)
    {
        return value;
    }

    internal static unsafe SubdomainItem* IdentitySubdomain(SubdomainItem* value)
    {
        return value;
    }

    internal static unsafe SubdomainItem* IdentitySubdomainAlt(SubdomainItem* value)
    {
        return value;
    }

    internal static unsafe RstpPortStateInformation* IdentityPortState(RstpPortStateInformation* value)
    {
        return value;
    }

    internal static unsafe RstpPortStateInformation* IdentityPortStateAlt(RstpPortStateInformation* value)
    {
        return value;
    }

    /// <summary>
    /// Reads the first 8 bytes at self and returns them as a port-state element address.
    /// </summary>
    internal static unsafe RstpPortStateInformation* GetKlPortState(std.kl* self)
    {
        return (RstpPortStateInformation*)*(long*)self;
    }

    /// <summary>
    /// Returns self; the allocator argument does not influence the choice.
    /// </summary>
    internal static unsafe std.PortStateAllocatorView* SelectKcCursorAlt(std.PortStateAllocatorView* self, std.PortStateAllocatorView* allocator)
    {
        return self;
    }

    /// <summary>
    /// Same 24-byte-stride bound as the other port-state limits.
    /// </summary>
    internal static unsafe ulong MaxKcCountAlt(std.PortStateAllocatorView* allocator)
    {
        return 768614336404564650ul;
    }

    internal static unsafe RstpPortStateInformation* AllocateKcStatesAlt(std.PortStateAllocatorView* allocator, ulong count, void* hint)
    {
        return (RstpPortStateInformation*)flh(count, 24ul, true);
    }

    /// <summary>
    /// Iterators compare only their stored 8-byte addresses, so two iterators are equal exactly
    /// when they hold the same element address; a null-headed begin equals any other null iterator.
    /// U1 marshals the result as one byte.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool JgNotEqual(std.PortStateConstIterator* self, std.PortStateConstIterator* right)
    {
        return *(long*)self != *(long*)right;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool JgEqual(std.PortStateConstIterator* self, std.PortStateConstIterator* right)
    {
        return *(long*)self == *(long*)right;
    }

    internal static unsafe RstpPortStateInformation* GetJgPortState(std.PortStateConstIterator* self)
    {
        return (RstpPortStateInformation*)*(long*)self;
    }

    /// <summary>
    /// Stores target as the iterator's address; the container argument is not recorded, so the
    /// iterator carries no link back to its container.
    /// </summary>
    internal static unsafe std.PortStateConstIterator* SetJgPortState(std.PortStateConstIterator* self, RstpPortStateInformation* target, std._Container_base0* container)
    {
        *(long*)self = (long)target;
        return self;
    }

    internal static unsafe RstpPortStateInformation* GetJhPortState(std.PortStateIterator* self)
    {
        return (RstpPortStateInformation*)*(long*)self;
    }

    /// <summary>
    /// Same address store for the mutable iterator; container is not kept.
    /// </summary>
    internal static unsafe std.PortStateIterator* SetJhPortState(std.PortStateIterator* self, RstpPortStateInformation* target, std._Container_base0* container)
    {
        *(long*)self = (long)target;
        return self;
    }

    /// <summary>
    /// Reads 8 bytes at self as a subdomain element address.
    /// </summary>
    internal static unsafe SubdomainItem* GetKpSubdomain(std.kp* self)
    {
        return (SubdomainItem*)*(long*)self;
    }

    internal static unsafe std.SubdomainAllocatorView* SelectJwCursor(std.SubdomainAllocatorView* self, std.SubdomainAllocatorView* allocator)
    {
        return self;
    }

    internal static unsafe ulong MaxJwCountAlt(std.SubdomainAllocatorView* allocator)
    {
        return 288230376151711743ul;
    }

    internal static unsafe SubdomainItem* AllocateJwItemsAlt(std.SubdomainAllocatorView* allocator, ulong count, void* hint)
    {
        return (SubdomainItem*)flh(count, 64ul, true);
    }

    /// <summary>
    /// Address-only comparison, as for the port-state iterators.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool JjNotEqual(std.SubdomainConstIterator* self, std.SubdomainConstIterator* right)
    {
        return *(long*)self != *(long*)right;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool JjEqual(std.SubdomainConstIterator* self, std.SubdomainConstIterator* right)
    {
        return *(long*)self == *(long*)right;
    }

    internal static unsafe SubdomainItem* GetJjSubdomain(std.SubdomainConstIterator* self)
    {
        return (SubdomainItem*)*(long*)self;
    }

    /// <summary>
    /// Stores target; container is not recorded.
    /// </summary>
    internal static unsafe std.SubdomainConstIterator* SetJjSubdomain(std.SubdomainConstIterator* self, SubdomainItem* target, std._Container_base0* container)
    {
        *(long*)self = (long)target;
        return self;
    }

    internal static unsafe SubdomainItem* GetJkSubdomain(std.SubdomainIterator* self)
    {
        return (SubdomainItem*)*(long*)self;
    }

    internal static unsafe std.SubdomainIterator* SetJkSubdomain(std.SubdomainIterator* self, SubdomainItem* target, std._Container_base0* container)
    {
        *(long*)self = (long)target;
        return self;
    }

    /// <summary>
    /// Reads 8 bytes at self as a device element address.
    /// </summary>
    internal static unsafe ArniRedundantUnicastDevice* GetKtDevice(std.kt* self)
    {
        return (ArniRedundantUnicastDevice*)*(long*)self;
    }

    internal static unsafe std.UnicastDeviceAllocatorView* SelectJqCursor(std.UnicastDeviceAllocatorView* self, std.UnicastDeviceAllocatorView* allocator)
    {
        return self;
    }

    /// <summary>
    /// Same 96-byte-stride bound as the other device limits.
    /// </summary>
    internal static unsafe ulong MaxJqCountAlt(std.UnicastDeviceAllocatorView* allocator)
    {
        return 192153584101141162ul;
    }

    internal static unsafe ArniRedundantUnicastDevice* AllocateJqDevicesAlt(std.UnicastDeviceAllocatorView* allocator, ulong count, void* hint)
    {
        return (ArniRedundantUnicastDevice*)flh(count, 96ul, true);
    }

    /// <summary>
    /// Address-only comparison for device iterators; the result is marshalled as one byte.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool JmNotEqual(std.UnicastDeviceConstIterator* self, std.UnicastDeviceConstIterator* right)
    {
        return *(long*)self != *(long*)right;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool JmEqual(std.UnicastDeviceConstIterator* self, std.UnicastDeviceConstIterator* right)
    {
        return *(long*)self == *(long*)right;
    }

    internal static unsafe ArniRedundantUnicastDevice* GetJmDevice(std.UnicastDeviceConstIterator* self)
    {
        return (ArniRedundantUnicastDevice*)*(long*)self;
    }

    /// <summary>
    /// Stores target as the iterator's address and returns self; container is not kept.
    /// </summary>
    internal static unsafe std.UnicastDeviceConstIterator* SetJmDevice(std.UnicastDeviceConstIterator* self, ArniRedundantUnicastDevice* target, std._Container_base0* container)
    {
        *(long*)self = (long)target;
        return self;
    }
}
