/*
 * Connects native Omneo agent event handlers to managed handlers, and provides the raw-pointer
 * helpers behind vectors of network addresses, unicast devices, DNS subdomains and strings. Native
 * ARNI and bridge handlers keep a GCHandle at byte offset 92. The Store functions create that
 * handle; the Dispatch functions read it back through the Get functions and forward each event to
 * the managed handler's matching InternalOn method; the Free functions release it and zero the
 * slot. Vectors are three consecutive pointers (first element, end of elements, end of storage),
 * and iterators are one pointer into that range. Allocators check a per-type element cap before
 * calling @new for count times element size. The Construct helpers copy a value into given storage
 * and delete that storage if the copy throws.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security;
using Ixdalin.Omneo.Events;

internal partial class Module1
{
    private const uint NetworkAddressSize = 52u;
    private const uint DnsSubdomainSize = 68u;
    /// <summary>
    /// Upper bound on a network address element count, checked before allocating and returned by
    /// every max-size query below. 82595524 × 52 = 4294967248, which is still below uint.MaxValue,
    /// so the byte-size multiplication cannot wrap for any count that passes the check.
    /// </summary>
    private const uint MaxNetworkAddressElements = 82595524u;
    /// <summary>
    /// Upper bound on a DNS subdomain element count, checked in AllocateDnsSubdomains. 63161283 ×
    /// 68 = 4294967244 stays below uint.MaxValue, so the byte size computed from an accepted count
    /// never wraps.
    /// </summary>
    private const uint MaxDnsSubdomainElements = 63161283u;

    // The managed handler's GC handle is held at this offset inside the native event handlers.
    private const int EventHandlerSlotOffset = 92;

    // A network address view keeps its element range (first, last) at this offset.
    private const int ViewItemsOffset = 4;

    internal static unsafe OmneoDnsSubdomain* AllocateDnsSubdomains(uint _Count, OmneoDnsSubdomain* hint)
    {
        // Stays null for a zero count, so an empty request yields a null pointer rather than a
        // zero-length block.
        void* memory = null;
        if (_Count != 0u)
        {
            // The cap is checked before the multiplication below, which keeps the uint product in
            // range.
            if (_Count > MaxDnsSubdomainElements)
            {
                gjb();
                return null;
            }
            memory = @new(_Count * DnsSubdomainSize);
            if (memory == null)
            {
                gjb();
                return null;
            }
        }
        return (OmneoDnsSubdomain*)memory;
    }

    /// <summary>
    /// Returns its argument unchanged. The pointer-forwarding helpers in this class do no copying
    /// or checking of their own.
    /// </summary>
    internal static unsafe OcaString* AsStringPointer(OcaString* _Arg)
    {
        return _Arg;
    }

    internal static unsafe OcaString* AsStringPointerCopy(OcaString* _Arg)
    {
        return _Arg;
    }

    internal static unsafe OmneoRedundantUnicastDevice* AsUnicastDevicePointer(OmneoRedundantUnicastDevice* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// The allocator is not used. When _Ptr is non-null, gis copies _V0 into it. When _Ptr is null,
    /// nothing is built and nothing is deleted.
    /// </summary>
    internal static unsafe void ConstructUnicastDevice(UnicastDeviceAllocator* _Al, OmneoRedundantUnicastDevice* _Ptr, OmneoRedundantUnicastDevice* _V0)
    {
        // Set only after gis returns normally. If gis throws, the flag stays false, the finally
        // block deletes _Ptr's storage, and the exception continues to the caller.
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gis(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    internal static unsafe OmneoRedundantUnicastDevice* AsUnicastDevicePointerCopy(OmneoRedundantUnicastDevice* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Same body as ConstructUnicastDevice. The storage is released only when gis throws, so
    /// callers must not delete _Ptr again in that case.
    /// </summary>
    internal static unsafe void ConstructUnicastDeviceCopy(UnicastDeviceAllocator* _Al, OmneoRedundantUnicastDevice* _Ptr, OmneoRedundantUnicastDevice* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gis(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    internal static unsafe OmneoDnsSubdomain* AsDnsSubdomainPointer(OmneoDnsSubdomain* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Same pattern as the unicast-device construct, using ConstructDnsSubdomain for DNS subdomains. The storage is
    /// deleted only when the copy throws.
    /// </summary>
    internal static unsafe void ConstructDnsSubdomain(DnsSubdomainAllocator* _Al, OmneoDnsSubdomain* _Ptr, OmneoDnsSubdomain* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                // Resolves to the two-argument ConstructDnsSubdomain overload, not to this
                // allocator overload, because the argument count differs. That overload does the
                // actual copy from _V0 into _Ptr.
                ConstructDnsSubdomain(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    internal static unsafe OmneoDnsSubdomain* AsDnsSubdomainPointerCopy(OmneoDnsSubdomain* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Same sequence as the allocator overload above: copy through the two-argument
    /// ConstructDnsSubdomain, and delete _Ptr's storage only if that copy throws.
    /// </summary>
    internal static unsafe void ConstructDnsSubdomainCopy(DnsSubdomainAllocator* _Al, OmneoDnsSubdomain* _Ptr, OmneoDnsSubdomain* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                ConstructDnsSubdomain(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    /// <summary>
    /// Ignores both pointers and returns a fresh tag. The Copy helpers below build the same kind of
    /// tag and pass it to bpb, bpd and bpf.
    /// </summary>
    internal static unsafe std._Nonscalar_ptr_iterator_tag IteratorTagForStrings(OcaString* first, OcaString* last)
    {
        return new std._Nonscalar_ptr_iterator_tag();
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag IteratorTagForUnicastDevices(OmneoRedundantUnicastDevice* first, OmneoRedundantUnicastDevice* last)
    {
        return new std._Nonscalar_ptr_iterator_tag();
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag IteratorTagForDnsSubdomains(OmneoDnsSubdomain* first, OmneoDnsSubdomain* last)
    {
        return new std._Nonscalar_ptr_iterator_tag();
    }

    /// <summary>
    /// Forwards the half-open range [_First, _Last), the destination and the allocator to bpb with
    /// 0 and a tag, and returns whatever pointer bpb returns.
    /// </summary>
    internal static unsafe OcaString* CopyStrings(OcaString* _First, OcaString* _Last, OcaString* _Dest, StringAllocator* _Al)
    {
        return bpb(_First, _Last, _Dest, _Al, 0, new std._Nonscalar_ptr_iterator_tag());
    }

    /// <summary>
    /// Unicast-device counterpart of CopyStrings, delegating to bpd with the same extra arguments.
    /// </summary>
    internal static unsafe OmneoRedundantUnicastDevice* CopyUnicastDevices(OmneoRedundantUnicastDevice* _First, OmneoRedundantUnicastDevice* _Last, OmneoRedundantUnicastDevice* _Dest, UnicastDeviceIteratorAllocator* _Al)
    {
        return bpd(_First, _Last, _Dest, _Al, 0, new std._Nonscalar_ptr_iterator_tag());
    }

    /// <summary>
    /// DNS-subdomain counterpart of CopyStrings, delegating to bpf.
    /// </summary>
    internal static unsafe OmneoDnsSubdomain* CopyDnsSubdomains(OmneoDnsSubdomain* _First, OmneoDnsSubdomain* _Last, OmneoDnsSubdomain* _Dest, DnsSubdomainIteratorAllocator* _Al)
    {
        return bpf(_First, _Last, _Dest, _Al, 0, new std._Nonscalar_ptr_iterator_tag());
    }

    /// <summary>
    /// Takes the value by pointer, like the other construct helpers. If gis throws, _Ptr's storage
    /// is deleted before the exception propagates.
    /// </summary>
    internal static unsafe void ConstructUnicastDeviceByValue(UnicastDeviceAllocator* allocator, OmneoRedundantUnicastDevice* _Ptr, OmneoRedundantUnicastDevice* _Val)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gis(_Ptr, _Val);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    /// <summary>
    /// DNS subdomain version of ConstructUnicastDeviceByValue: the copy goes through the
    /// two-argument ConstructDnsSubdomain.
    /// </summary>
    internal static unsafe void ConstructDnsSubdomainByValue(DnsSubdomainAllocator* allocator, OmneoDnsSubdomain* _Ptr, OmneoDnsSubdomain* _Val)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                ConstructDnsSubdomain(_Ptr, _Val);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    /// <summary>
    /// Identical in effect to ConstructUnicastDevice. The allocator is not read, and a null _Ptr is
    /// a no-op.
    /// </summary>
    internal static unsafe void ConstructUnicastDeviceFromRef(UnicastDeviceAllocator* allocator, OmneoRedundantUnicastDevice* _Ptr, OmneoRedundantUnicastDevice* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gis(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    /// <summary>
    /// Identical in effect to ConstructDnsSubdomain with an allocator.
    /// </summary>
    internal static unsafe void ConstructDnsSubdomainFromRef(DnsSubdomainAllocator* allocator, OmneoDnsSubdomain* _Ptr, OmneoDnsSubdomain* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                ConstructDnsSubdomain(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    /// <summary>
    /// Ignores its argument and always returns null; the two functions that follow do the same for
    /// their types.
    /// </summary>
    internal static unsafe OcaString* NullStringPointer(OcaString* unused)
    {
        return null;
    }

    internal static unsafe OmneoRedundantUnicastDevice* NullUnicastDevicePointer(OmneoRedundantUnicastDevice* unused)
    {
        return null;
    }

    internal static unsafe OmneoDnsSubdomain* NullDnsSubdomainPointer(OmneoDnsSubdomain* unused)
    {
        return null;
    }

    /// <summary>
    /// Accepts an iterator-allocator type but uses it no more than the other overloads. gis does
    /// the copy, and storage is deleted on a throw.
    /// </summary>
    internal static unsafe void ConstructUnicastDeviceWithIterator(UnicastDeviceIteratorAllocator* allocator, OmneoRedundantUnicastDevice* _Ptr, OmneoRedundantUnicastDevice* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gis(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    /// <summary>
    /// DNS subdomain variant taking an iterator allocator. The behaviour matches
    /// ConstructDnsSubdomainWithIterator's unicast counterpart.
    /// </summary>
    internal static unsafe void ConstructDnsSubdomainWithIterator(DnsSubdomainIteratorAllocator* allocator, OmneoDnsSubdomain* _Ptr, OmneoDnsSubdomain* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                ConstructDnsSubdomain(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    internal static unsafe OcaString* ForwardStringPointer(OcaString* _Arg)
    {
        return _Arg;
    }

    internal static unsafe OmneoRedundantUnicastDevice* ForwardUnicastDevicePointer(OmneoRedundantUnicastDevice* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Another copy-construct wrapper with the same rule: when _Ptr is non-null, its storage is
    /// released only if gis throws.
    /// </summary>
    internal static unsafe void ConstructUnicastDeviceChecked(UnicastDeviceAllocator* _Al, OmneoRedundantUnicastDevice* _Ptr, OmneoRedundantUnicastDevice* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gis(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    internal static unsafe OmneoDnsSubdomain* ForwardDnsSubdomainPointer(OmneoDnsSubdomain* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Same as the other DNS construct wrappers. There is no additional checking beyond the null
    /// test on _Ptr.
    /// </summary>
    internal static unsafe void ConstructDnsSubdomainChecked(DnsSubdomainAllocator* _Al, OmneoDnsSubdomain* _Ptr, OmneoDnsSubdomain* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                ConstructDnsSubdomain(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    /// <summary>
    /// Same try/finally pattern as ConstructUnicastDevice, with the allocator unused.
    /// </summary>
    internal static unsafe void ConstructUnicastDeviceGuarded(UnicastDeviceAllocator* allocator, OmneoRedundantUnicastDevice* _Ptr, OmneoRedundantUnicastDevice* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                gis(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    /// <summary>
    /// Same try/finally pattern as the other DNS construct wrappers.
    /// </summary>
    internal static unsafe void ConstructDnsSubdomainGuarded(DnsSubdomainAllocator* allocator, OmneoDnsSubdomain* _Ptr, OmneoDnsSubdomain* _V0)
    {
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                ConstructDnsSubdomain(_Ptr, _V0);
            }
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(_Ptr, _Ptr);
            }
        }
    }

    /// <summary>
    /// Returns self without reading other, so using it as an assignment copies no proxy state.
    /// </summary>
    internal static unsafe OmneoArniAgentProxy* SelfArniAgentProxy(OmneoArniAgentProxy* self, OmneoArniAgentProxy* other)
    {
        return self;
    }

    /// <summary>
    /// Reads the GCHandle kept 92 bytes into the native handler, recovers the managed
    /// OmneoArniAgentEventHandler, and forwards the label event with all arguments unchanged.
    /// StoreArniAgentHandle must already have filled that slot. After FreeArniAgentHandle zeroes
    /// it, GCHandle.FromIntPtr rejects the zero value.
    /// </summary>
    internal static unsafe void DispatchArniLabelChanged(OmneoArniAgentNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* label, OcaPropertyChangeType changeType)
    {
        GetArniAgentHandleTarget((ArniAgentHandleSlot*)((byte*)self + EventHandlerSlotOffset)).InternalOnLabelChanged(sessionID, context, emitterONo, label, changeType);
    }

    /// <summary>
    /// Same slot lookup as DispatchArniLabelChanged, forwarding the owner change to
    /// InternalOnOwnerChanged.
    /// </summary>
    internal static unsafe void DispatchArniOwnerChanged(OmneoArniAgentNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, uint owner, OcaPropertyChangeType changeType)
    {
        GetArniAgentHandleTarget((ArniAgentHandleSlot*)((byte*)self + EventHandlerSlotOffset)).InternalOnOwnerChanged(sessionID, context, emitterONo, owner, changeType);
    }

    /// <summary>
    /// Forwards the memory utilization byte to the managed handler through the handle at offset 92.
    /// </summary>
    internal static unsafe void DispatchArniMemoryUtilization(OmneoArniAgentNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, byte memoryUtilization)
    {
        GetArniAgentHandleTarget((ArniAgentHandleSlot*)((byte*)self + EventHandlerSlotOffset)).InternalOnMemoryUtilization(sessionID, context, emitterONo, memoryUtilization);
    }

    /// <summary>
    /// Forwards the DNS utilization value the same way as the other ARNI dispatchers.
    /// </summary>
    internal static unsafe void DispatchArniDnsUtilization(OmneoArniAgentNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, uint dnsUtilization)
    {
        GetArniAgentHandleTarget((ArniAgentHandleSlot*)((byte*)self + EventHandlerSlotOffset)).InternalOnDnsUtilization(sessionID, context, emitterONo, dnsUtilization);
    }

    /// <summary>
    /// Passes the four string pointers through unchanged. The managed handler receives native
    /// OcaString pointers, so it reads them only during the call.
    /// </summary>
    internal static unsafe void DispatchArniNodeNameInformationChanged(OmneoArniAgentNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* nodeName, OcaString* dnsServer, OcaString* dnsZone, OcaString* ipAddress)
    {
        GetArniAgentHandleTarget((ArniAgentHandleSlot*)((byte*)self + EventHandlerSlotOffset)).InternalOnNodeNameInformationChanged(sessionID, context, emitterONo, nodeName, dnsServer, dnsZone, ipAddress);
    }

    /// <summary>
    /// Forwards device type and the five string pointers to InternalOnDomainNameInformationChanged
    /// in the order they arrive.
    /// </summary>
    internal static unsafe void DispatchArniDomainNameInformationChanged(OmneoArniAgentNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OmneoArniDeviceType deviceType, OcaString* nodeName, OcaString* subDomainName, OcaString* dnsServer, OcaString* ipAddress, OcaString* subnetMask)
    {
        GetArniAgentHandleTarget((ArniAgentHandleSlot*)((byte*)self + EventHandlerSlotOffset)).InternalOnDomainNameInformationChanged(sessionID, context, emitterONo, deviceType, nodeName, subDomainName, dnsServer, ipAddress, subnetMask);
    }

    /// <summary>
    /// Forwards the unicast device count and both port states to the managed handler.
    /// </summary>
    internal static unsafe void DispatchArniPtpInformationChanged(OmneoArniAgentNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, byte numberOfUnicastDevices, OmneoArniPortState unicastPortState, OmneoArniPortState multicastPortState)
    {
        GetArniAgentHandleTarget((ArniAgentHandleSlot*)((byte*)self + EventHandlerSlotOffset)).InternalOnPtpInformationChanged(sessionID, context, emitterONo, numberOfUnicastDevices, unicastPortState, multicastPortState);
    }

    /// <summary>
    /// Forwards the three flags to InternalOnDnsInformationChanged.
    /// </summary>
    internal static unsafe void DispatchArniDnsInformationChanged(OmneoArniAgentNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, bool enabled, bool namedRunning, bool dnsextdRunning)
    {
        GetArniAgentHandleTarget((ArniAgentHandleSlot*)((byte*)self + EventHandlerSlotOffset)).InternalOnDnsInformationChanged(sessionID, context, emitterONo, enabled, namedRunning, dnsextdRunning);
    }

    /// <summary>
    /// Allocates a normal GCHandle, which keeps target reachable while the handle exists, and
    /// writes its IntPtr form into the slot. Each call allocates a new handle, so every store needs
    /// a matching FreeArniAgentHandle.
    /// </summary>
    internal static unsafe ArniAgentHandleSlot* StoreArniAgentHandle(ArniAgentHandleSlot* slot, OmneoArniAgentEventHandler target)
    {
        *(IntPtr*)slot = GCHandle.ToIntPtr(GCHandle.Alloc(target));
        return slot;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void FreeArniAgentHandle(ArniAgentHandleSlot* slot)
    {
        // Rebuilds the handle from the stored IntPtr. Free releases the target so the collector
        // can reclaim it.
        GCHandle handle = GCHandle.FromIntPtr(*(IntPtr*)slot);
        // Zeroing the slot after Free makes a later lookup through this slot see IntPtr.Zero
        // instead of a released handle value.
        handle.Free();
        *(IntPtr*)slot = IntPtr.Zero;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe ArniAgentHandleSlot* SetArniAgentHandleTarget(ArniAgentHandleSlot* slot, OmneoArniAgentEventHandler target)
    {
        // Reuses the existing handle and only swaps its target. No new handle is allocated, so the
        // slot value stays the same and still needs one Free later.
        GCHandle handle = GCHandle.FromIntPtr(*(IntPtr*)slot);
        handle.Target = target;
        return slot;
    }

    [SecuritySafeCritical]
    internal static unsafe OmneoArniAgentEventHandler GetArniAgentHandleTarget(ArniAgentHandleSlot* slot)
    {
        // Requires a live handle in the slot. The cast to OmneoArniAgentEventHandler matches what
        // StoreArniAgentHandle and SetArniAgentHandleTarget put there.
        GCHandle handle = GCHandle.FromIntPtr(*(IntPtr*)slot);
        return (OmneoArniAgentEventHandler)handle.Target;
    }

    internal static unsafe OmneoBridgeAgent.OmneoBridgeNotificationEventHandler* AssignBridgeNotificationHandler(OmneoBridgeAgent.OmneoBridgeNotificationEventHandler* self, OmneoBridgeAgent.OmneoBridgeNotificationEventHandler* other)
    {
        // glq handles the part viewed as the helper interface; the int at byte offset 4 is then
        // copied separately from other into self.
        glq((OmneoBridgeHelper.IOmneoBridgeNotificationEventHandler*)self, (OmneoBridgeHelper.IOmneoBridgeNotificationEventHandler*)other);
        *(int*)((byte*)self + 4) = *(int*)((byte*)other + 4);
        return self;
    }

    internal static unsafe ushort GetNetworkAddressCountShort(NetworkAddressVectorView* self)
    {
        // A network address view keeps its first and end pointers at byte offset 4, so range[0]
        // and range[1] bracket the elements.
        Ocp1NetworkAddress** range = (Ocp1NetworkAddress**)((byte*)self + ViewItemsOffset);
        // The pointer difference counts elements, not bytes, and is narrowed to ushort. For
        // example, first = p and end = p + 3 gives 3.
        return (ushort)(range[1] - range[0]);
    }

    internal static unsafe Ocp1NetworkAddress* GetNetworkAddressAt(NetworkAddressVectorView* self, ushort position)
    {
        Ocp1NetworkAddress** range = (Ocp1NetworkAddress**)((byte*)self + ViewItemsOffset);
        // Returns the address of element position, counted from the first pointer. position is not
        // compared with the end.
        return range[0] + position;
    }

    internal static unsafe void AppendNetworkAddress(NetworkAddressVectorView* self, Ocp1NetworkAddress* element)
    {
        Ocp1NetworkAddress** range = (Ocp1NetworkAddress**)((byte*)self + ViewItemsOffset);
        // Passes the current count as the position to bsh. With 3 elements, position 3 is the slot
        // after the last one, so the element goes at the end.
        bsh(self, (ushort)(range[1] - range[0]), element);
    }

    // A vector keeps three pointers: first element, end of elements and end of storage.
    internal static unsafe NetworkAddressVector* InitializeNetworkAddressVector(NetworkAddressVector* self)
    {
        // Nulling all three pointers gives an empty vector: size 0, storage 0, and begin equal to
        // end.
        Ocp1NetworkAddress** range = (Ocp1NetworkAddress**)self;
        range[0] = null;
        range[1] = null;
        range[2] = null;
        return self;
    }

    internal static unsafe void DestroyNetworkAddressVector(NetworkAddressVector* self)
    {
        // All cleanup is delegated to bsn.
        bsn(self);
    }

    /// <summary>
    /// A mutable iterator is just the first-element pointer. Comparing it with
    /// EndNetworkAddressIterator's result yields the loop bounds.
    /// </summary>
    internal static unsafe NetworkAddressIterator* BeginNetworkAddressIterator(NetworkAddressVector* self, NetworkAddressIterator* result)
    {
        *(Ocp1NetworkAddress**)result = ((Ocp1NetworkAddress**)self)[0];
        return result;
    }

    /// <summary>
    /// The end iterator points one past the last element and must not be dereferenced.
    /// </summary>
    internal static unsafe NetworkAddressIterator* EndNetworkAddressIterator(NetworkAddressVector* self, NetworkAddressIterator* result)
    {
        *(Ocp1NetworkAddress**)result = ((Ocp1NetworkAddress**)self)[1];
        return result;
    }

    internal static unsafe uint GetNetworkAddressVectorSize(NetworkAddressVector* self)
    {
        Ocp1NetworkAddress** range = (Ocp1NetworkAddress**)self;
        // Element count as a pointer difference: with range[0] = p and range[1] = p + 4 this
        // returns 4, and an initialized empty vector returns 0.
        return (uint)(range[1] - range[0]);
    }

    internal static unsafe Ocp1NetworkAddress* DereferenceNetworkAddressIterator(NetworkAddressIterator* self)
    {
        // Returns the element pointer the iterator holds, with no bounds check.
        return *(Ocp1NetworkAddress**)self;
    }

    internal static unsafe NetworkAddressIterator* AdvanceNetworkAddressIterator(NetworkAddressIterator* self)
    {
        *(Ocp1NetworkAddress**)self += 1;
        return self;
    }

    internal static unsafe bool NetworkAddressIteratorNotEqual(NetworkAddressIterator* self, NetworkAddressIterator* _Right)
    {
        // Two iterators differ exactly when they hold different element pointers. This is the
        // usual loop test against the end iterator.
        return *(Ocp1NetworkAddress**)self != *(Ocp1NetworkAddress**)_Right;
    }

    internal static unsafe Ocp1NetworkAddress* GetNetworkAddressAtIndex(NetworkAddressVector* self, uint _Pos)
    {
        // Indexes from the first element without comparing _Pos with the size.
        return ((Ocp1NetworkAddress**)self)[0] + _Pos;
    }

    internal static unsafe bool IsNetworkAddressInRange(NetworkAddressVector* self, Ocp1NetworkAddress* _Ptr)
    {
        Ocp1NetworkAddress** range = (Ocp1NetworkAddress**)self;
        // Half-open test: true for first <= _Ptr < end. The end pointer itself and slots beyond
        // the elements in the spare storage count as out of range.
        return _Ptr < range[1] && range[0] <= _Ptr;
    }

    /// <summary>
    /// Does nothing with the range it is given.
    /// </summary>
    internal static unsafe void NoOpNetworkAddressRange(NetworkAddressVector* self, Ocp1NetworkAddress* first, Ocp1NetworkAddress* last)
    {
    }

    internal static unsafe NetworkAddressAllocator* AsNetworkAddressAllocator(NetworkAddressAllocator* self)
    {
        return self;
    }

    /// <summary>
    /// The allocator argument is ignored. The three pointers are nulled exactly as in
    /// InitializeNetworkAddressVector.
    /// </summary>
    internal static unsafe NetworkAddressList* InitializeNetworkAddressList(NetworkAddressList* self, NetworkAddressAllocator* allocator)
    {
        Ocp1NetworkAddress** range = (Ocp1NetworkAddress**)self;
        range[0] = null;
        range[1] = null;
        range[2] = null;
        return self;
    }

    /// <summary>
    /// Returns result untouched; neither self nor result is read or written.
    /// </summary>
    internal static unsafe NetworkAddressAllocatorBase* GetNetworkAddressListBegin(NetworkAddressList* self, NetworkAddressAllocatorBase* result)
    {
        return result;
    }

    internal static unsafe NetworkAddressAllocatorBase* ReturnNetworkAddressListCopy(NetworkAddressAllocatorBase* self, NetworkAddressAllocatorBase* result)
    {
        return result;
    }

    /// <summary>
    /// Stores _Parg as the iterator's position. _Pvector is ignored, so the iterator carries no
    /// owning-container link.
    /// </summary>
    internal static unsafe NetworkAddressIterator* InitializeNetworkAddressIterator(NetworkAddressIterator* self, Ocp1NetworkAddress* _Parg, std._Container_base0* _Pvector)
    {
        *(Ocp1NetworkAddress**)self = _Parg;
        return self;
    }

    /// <summary>
    /// Pointer equality, the exact inverse of NetworkAddressIteratorNotEqual.
    /// </summary>
    internal static unsafe bool NetworkAddressIteratorEqual(NetworkAddressIterator* self, NetworkAddressIterator* _Right)
    {
        return *(Ocp1NetworkAddress**)self == *(Ocp1NetworkAddress**)_Right;
    }

    internal static unsafe uint GetNetworkAddressVectorCapacity(NetworkAddressVector* self)
    {
        Ocp1NetworkAddress** range = (Ocp1NetworkAddress**)self;
        // Counts slots between the end of elements and the end of storage. For example, storage
        // for 8 with 5 used gives 3.
        return (uint)(range[2] - range[1]);
    }

    /// <summary>
    /// The const iterator has the same one-pointer layout as the mutable iterator and starts at the
    /// first element.
    /// </summary>
    internal static unsafe NetworkAddressConstIterator* BeginNetworkAddressConstIterator(NetworkAddressVector* self, NetworkAddressConstIterator* result)
    {
        *(Ocp1NetworkAddress**)result = ((Ocp1NetworkAddress**)self)[0];
        return result;
    }

    /// <summary>
    /// Returns the fixed cap whatever the vector holds.
    /// </summary>
    internal static unsafe uint MaxNetworkAddressCount(NetworkAddressVector* self)
    {
        return MaxNetworkAddressElements;
    }

    internal static unsafe NetworkAddressConstIterator* InsertNetworkAddressAtIterator(NetworkAddressVector* self, NetworkAddressConstIterator* result, NetworkAddressIterator _Where, Ocp1NetworkAddress* _Val)
    {
        // Delegates to bti with a count of 1, so one copy of _Val goes in at _Where. result is
        // filled by bti and then returned.
        bti(self, result, _Where, 1u, _Val);
        return result;
    }

    internal static unsafe uint ComputeNetworkAddressGrowth(NetworkAddressVector* self, uint _Count)
    {
        Ocp1NetworkAddress** range = (Ocp1NetworkAddress**)self;
        // Capacity here is the full storage length, from range[0] to range[2].
        uint capacity = (uint)(range[2] - range[0]);
        uint half = capacity >> 1;
        uint grown;
        // This checks whether capacity + half would exceed the cap, without computing the sum
        // first. When it would, grown is set to 0, so the final choice falls to _Count.
        if (MaxNetworkAddressElements - half < capacity)
        {
            grown = 0u;
        }
        else
        {
            grown = half + capacity;
        }
        // Returns the larger of the grown size and the request. With capacity 10, half is 5 and
        // grown is 15: a request of 12 yields 15, and a request of 20 yields 20. With capacity 0,
        // grown is 0, so the request itself is used.
        return grown >= _Count ? grown : _Count;
    }

    internal static unsafe NetworkAddressAllocatorBase* NetworkAddressAllocatorDefault(NetworkAddressAllocatorBase* self)
    {
        return self;
    }

    internal static unsafe NetworkAddressAllocatorBase* NetworkAddressAllocatorFrom(NetworkAddressAllocatorBase* self, NetworkAddressAllocator* _Right)
    {
        return self;
    }

    internal static unsafe Ocp1NetworkAddress* AllocateNetworkAddresses(NetworkAddressAllocatorBase* self, uint _Count)
    {
        void* memory = null;
        if (_Count != 0u)
        {
            if (_Count > MaxNetworkAddressElements)
            {
                gjb();
                return null;
            }
            memory = @new(_Count * NetworkAddressSize);
            if (memory == null)
            {
                gjb();
                return null;
            }
        }
        return (Ocp1NetworkAddress*)memory;
    }

    internal static unsafe void DeallocateNetworkAddresses(NetworkAddressAllocatorBase* self, Ocp1NetworkAddress* _Ptr, uint _Count)
    {
        // The count is ignored; the whole block is released through delete on the pointer.
        delete(_Ptr);
    }

    internal static unsafe NetworkAddressAllocator* CopyNetworkAddressAllocator(NetworkAddressAllocator* self, NetworkAddressAllocator* _Al)
    {
        return self;
    }

    /// <summary>
    /// A buffer starts with the same three null pointers as an empty vector.
    /// </summary>
    internal static unsafe NetworkAddressBuffer* InitializeNetworkAddressBuffer(NetworkAddressBuffer* self)
    {
        Ocp1NetworkAddress** range = (Ocp1NetworkAddress**)self;
        range[0] = null;
        range[1] = null;
        range[2] = null;
        return self;
    }

    /// <summary>
    /// Empty body: the iterator copy writes nothing into self.
    /// </summary>
    internal static unsafe void NoOpNetworkAddressIteratorCopy(NetworkAddressIterator* self, NetworkAddressIterator* other)
    {
    }

    internal static unsafe uint GetNetworkAddressVectorLength(NetworkAddressVector* self)
    {
        Ocp1NetworkAddress** range = (Ocp1NetworkAddress**)self;
        // Total storage slots, from range[0] to range[2]. With storage for 8 and 5 used, this
        // returns 8, while GetNetworkAddressVectorCapacity returns 3.
        return (uint)(range[2] - range[0]);
    }

    internal static unsafe NetworkAddressAllocator* SelectNetworkAddressAllocator(NetworkAddressAllocator* self, NetworkAddressAllocator* result)
    {
        // Returns result, not self, and reads neither.
        return result;
    }

    internal static unsafe NetworkAddressAllocator* AssignNetworkAddressAllocator(NetworkAddressAllocator* self, NetworkAddressAllocator* other)
    {
        return self;
    }

    /// <summary>
    /// As in DeallocateNetworkAddresses, the count is not read.
    /// </summary>
    internal static unsafe void DeallocateNetworkAddressBlock(NetworkAddressAllocator* self, Ocp1NetworkAddress* _Ptr, uint count)
    {
        delete(_Ptr);
    }

    /// <summary>
    /// Same checks and byte computation as AllocateNetworkAddresses, reached through the allocator
    /// type rather than its base.
    /// </summary>
    internal static unsafe Ocp1NetworkAddress* AllocateNetworkAddressBlock(NetworkAddressAllocator* self, uint _Count)
    {
        void* memory = null;
        if (_Count != 0u)
        {
            if (_Count > MaxNetworkAddressElements)
            {
                gjb();
                return null;
            }
            memory = @new(_Count * NetworkAddressSize);
            if (memory == null)
            {
                gjb();
                return null;
            }
        }
        return (Ocp1NetworkAddress*)memory;
    }

    /// <summary>
    /// The cap is the same constant whichever allocator form is asked.
    /// </summary>
    internal static unsafe uint MaxNetworkAddressAllocatorSize(NetworkAddressAllocatorBase* self)
    {
        return MaxNetworkAddressElements;
    }

    /// <summary>
    /// Same single-pointer initialization as InitializeNetworkAddressIterator, for the const
    /// iterator.
    /// </summary>
    internal static unsafe NetworkAddressConstIterator* InitializeNetworkAddressConstIterator(NetworkAddressConstIterator* self, Ocp1NetworkAddress* _Parg, std._Container_base0* _Pvector)
    {
        *(Ocp1NetworkAddress**)self = _Parg;
        return self;
    }

    internal static unsafe uint MaxNetworkAddressAllocatorCount(NetworkAddressAllocator* _Al)
    {
        return MaxNetworkAddressElements;
    }

    internal static unsafe uint MaxNetworkAddressPoolSize(NetworkAddressAllocator* self)
    {
        return MaxNetworkAddressElements;
    }

    /// <summary>
    /// _Off is signed and scaled by element size: +2 advances 104 bytes and -1 moves back one
    /// element. No range check is made.
    /// </summary>
    internal static unsafe NetworkAddressConstIterator* OffsetNetworkAddressConstIterator(NetworkAddressConstIterator* self, int _Off)
    {
        *(Ocp1NetworkAddress**)self += _Off;
        return self;
    }

    internal static unsafe NetworkAddressIterator* OffsetNetworkAddressIterator(NetworkAddressIterator* self, int _Off)
    {
        *(Ocp1NetworkAddress**)self += _Off;
        return self;
    }

    internal static unsafe Ocp1NetworkAddress* AsNetworkAddressPointer(Ocp1NetworkAddress* _Val)
    {
        return _Val;
    }

    /// <summary>
    /// The offset is a ushort, so this only moves forward, by at most 65535 elements.
    /// </summary>
    internal static unsafe void AdvanceNetworkAddressConstIteratorBy(NetworkAddressConstIterator* _Where, ushort _Off)
    {
        *(Ocp1NetworkAddress**)_Where += _Off;
    }

    internal static unsafe Ocp1NetworkAddress* AsNetworkAddressPointerCopy(Ocp1NetworkAddress* _Val)
    {
        return _Val;
    }

    /// <summary>
    /// Copies *_Val into every slot of [_First, _Last) through glt. When _First equals _Last, no
    /// slot is touched.
    /// </summary>
    internal static unsafe void FillNetworkAddresses(Ocp1NetworkAddress* _First, Ocp1NetworkAddress* _Last, Ocp1NetworkAddress* _Val)
    {
        Ocp1NetworkAddress* current = _First;
        if (_First != _Last)
        {
            do
            {
                glt(current, _Val);
                current++;
            } while (current != _Last);
        }
    }

    internal static unsafe Ocp1NetworkAddress* CopyNetworkAddressesBackward(Ocp1NetworkAddress* _First, Ocp1NetworkAddress* _Last, Ocp1NetworkAddress* _Dest)
    {
        // Starting at _Last and _Dest, both cursors are decremented before each copy. The
        // destination is therefore filled from its highest slot down, which keeps a source that
        // overlaps the destination's lower end intact until it is read.
        Ocp1NetworkAddress* destination = _Dest;
        Ocp1NetworkAddress* source = _Last;
        if (_First != _Last)
        {
            do
            {
                source--;
                destination--;
                glt(destination, source);
            } while (source != _First);
        }
        // Returns the new start of the copied block. For example, first = p, last = p + 2 and dest
        // = q + 5 copies p + 1 to q + 4 and p to q + 3, and returns q + 3. For an empty source, it
        // returns dest unchanged.
        return destination;
    }

    /// <summary>
    /// The hint is not read. Allocation follows the same zero, cap and failure rules as
    /// AllocateNetworkAddresses.
    /// </summary>
    internal static unsafe Ocp1NetworkAddress* AllocateNetworkAddressBuffer(uint _Count, Ocp1NetworkAddress* hint)
    {
        void* memory = null;
        if (_Count != 0u)
        {
            if (_Count > MaxNetworkAddressElements)
            {
                gjb();
                return null;
            }
            memory = @new(_Count * NetworkAddressSize);
            if (memory == null)
            {
                gjb();
                return null;
            }
        }
        return (Ocp1NetworkAddress*)memory;
    }

    internal static unsafe void FillNetworkAddressCount(Ocp1NetworkAddress* _First, uint _Count, Ocp1NetworkAddress* _Pval, NetworkAddressAllocatorBase* _Al)
    {
        // Forwards the first pointer, count, value pointer and allocator to bvd with 0 and a tag.
        bvd(_First, _Count, _Pval, _Al, 0, new std._Nonscalar_ptr_iterator_tag());
    }

    internal static unsafe Ocp1NetworkAddress* CopyNetworkAddressRange(NetworkAddressIterator _First, NetworkAddressIterator _Last, Ocp1NetworkAddress* _Dest, NetworkAddressAllocatorBase* _Al)
    {
        // The iterators are passed by value to bvg, which returns the pointer that becomes the
        // function's result.
        return bvg(_First, _Last, _Dest, _Al, new std._Nonscalar_ptr_iterator_tag());
    }

    internal static unsafe Ocp1NetworkAddress* AsNetworkAddressPointerPass(Ocp1NetworkAddress* _Arg)
    {
        return _Arg;
    }

    internal static unsafe Ocp1NetworkAddress* ForwardNetworkAddressPointer(Ocp1NetworkAddress* _Arg)
    {
        return _Arg;
    }

    internal static unsafe std.random_access_iterator_tag* AsRandomAccessIteratorTag(std.random_access_iterator_tag* self, NetworkAddressConstIterator* iterator)
    {
        return self;
    }

    /// <summary>
    /// The tag only selects this overload and is never read. The offset moves forward by _Off whole
    /// elements.
    /// </summary>
    internal static unsafe void AdvanceRandomAccessIterator(NetworkAddressConstIterator* _Where, ushort _Off, std.random_access_iterator_tag tag)
    {
        *(Ocp1NetworkAddress**)_Where += _Off;
    }

    /// <summary>
    /// Ignores both pointers and returns a fresh tag, like the other tag helpers.
    /// </summary>
    internal static unsafe std._Nonscalar_ptr_iterator_tag IteratorTagForNetworkAddresses(Ocp1NetworkAddress* first, Ocp1NetworkAddress* last)
    {
        return new std._Nonscalar_ptr_iterator_tag();
    }

    internal static unsafe Ocp1NetworkAddress* CopyNetworkAddressesForward(Ocp1NetworkAddress* _First, Ocp1NetworkAddress* _Last, Ocp1NetworkAddress* _Dest, NetworkAddressAllocatorBase* _Al)
    {
        // Forwards to bvj with 0 and a tag, returning bvj's result.
        return bvj(_First, _Last, _Dest, _Al, 0, new std._Nonscalar_ptr_iterator_tag());
    }

    internal static unsafe Ocp1NetworkAddress* ForwardNetworkAddressSource(Ocp1NetworkAddress* _Src)
    {
        return _Src;
    }

    /// <summary>
    /// Same effect as FillNetworkAddresses, but advances _First itself instead of a local copy. An
    /// empty range does nothing.
    /// </summary>
    internal static unsafe void FillNetworkAddressesForward(Ocp1NetworkAddress* _First, Ocp1NetworkAddress* _Last, Ocp1NetworkAddress* _Val)
    {
        if (_First != _Last)
        {
            do
            {
                glt(_First, _Val);
                _First++;
            } while (_First != _Last);
        }
    }

    /// <summary>
    /// Moves _Last and _Dest down together and copies each element with glt, returning the lowest
    /// destination slot written. The tag is never read.
    /// </summary>
    internal static unsafe Ocp1NetworkAddress* CopyNetworkAddressesBackwardTagged(Ocp1NetworkAddress* _First, Ocp1NetworkAddress* _Last, Ocp1NetworkAddress* _Dest, std._Nonscalar_ptr_iterator_tag tag)
    {
        if (_First != _Last)
        {
            do
            {
                _Last--;
                _Dest--;
                glt(_Dest, _Last);
            } while (_Last != _First);
        }
        return _Dest;
    }

    internal static unsafe Ocp1NetworkAddress* NullNetworkAddressPointer(Ocp1NetworkAddress* unused)
    {
        return null;
    }

    internal static unsafe std._Nonscalar_ptr_iterator_tag IteratorTagForNetworkAddressIterator(NetworkAddressIterator* iterator, Ocp1NetworkAddress** pointer)
    {
        return new std._Nonscalar_ptr_iterator_tag();
    }

    internal static unsafe Ocp1NetworkAddress* ReturnNetworkAddressPointer(Ocp1NetworkAddress* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Returns self without reading other, like SelfArniAgentProxy.
    /// </summary>
    internal static unsafe OmneoBridgeAgentProxy* SelfBridgeAgentProxy(OmneoBridgeAgentProxy* self, OmneoBridgeAgentProxy* other)
    {
        return self;
    }

    /// <summary>
    /// Uses the same offset-92 handle slot as the ARNI dispatchers, but recovers an
    /// OmneoBridgeAgentEventHandler before forwarding the label change.
    /// </summary>
    internal static unsafe void DispatchBridgeLabelChanged(OmneoBridgeAgentNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* label, OcaPropertyChangeType changeType)
    {
        GetBridgeAgentHandleTarget((BridgeAgentHandleSlot*)((byte*)self + EventHandlerSlotOffset)).InternalOnLabelChanged(sessionID, context, emitterONo, label, changeType);
    }

    /// <summary>
    /// Forwards the owner change through the bridge handler slot.
    /// </summary>
    internal static unsafe void DispatchBridgeOwnerChanged(OmneoBridgeAgentNativeEventHandler* self, ushort sessionID, OcaBlob* context, uint emitterONo, uint owner, OcaPropertyChangeType changeType)
    {
        GetBridgeAgentHandleTarget((BridgeAgentHandleSlot*)((byte*)self + EventHandlerSlotOffset)).InternalOnOwnerChanged(sessionID, context, emitterONo, owner, changeType);
    }

    /// <summary>
    /// Allocates a new normal GCHandle for the bridge handler. Each call needs a matching
    /// FreeBridgeAgentHandle.
    /// </summary>
    internal static unsafe BridgeAgentHandleSlot* StoreBridgeAgentHandle(BridgeAgentHandleSlot* slot, OmneoBridgeAgentEventHandler target)
    {
        *(IntPtr*)slot = GCHandle.ToIntPtr(GCHandle.Alloc(target));
        return slot;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void FreeBridgeAgentHandle(BridgeAgentHandleSlot* slot)
    {
        GCHandle handle = GCHandle.FromIntPtr(*(IntPtr*)slot);
        // Frees the handle, after which the slot is cleared so it no longer holds the released
        // value.
        handle.Free();
        *(IntPtr*)slot = IntPtr.Zero;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe BridgeAgentHandleSlot* SetBridgeAgentHandleTarget(BridgeAgentHandleSlot* slot, OmneoBridgeAgentEventHandler target)
    {
        // Replaces the target of the existing bridge handle without allocating a new one.
        GCHandle handle = GCHandle.FromIntPtr(*(IntPtr*)slot);
        handle.Target = target;
        return slot;
    }

    [SecuritySafeCritical]
    internal static unsafe OmneoBridgeAgentEventHandler GetBridgeAgentHandleTarget(BridgeAgentHandleSlot* slot)
    {
        // Requires a handle already stored by StoreBridgeAgentHandle. The cast expects the bridge
        // handler type.
        GCHandle handle = GCHandle.FromIntPtr(*(IntPtr*)slot);
        return (OmneoBridgeAgentEventHandler)handle.Target;
    }

    /// <summary>
    /// The port-state record is read by fixed byte offsets: enabled flag at 4, identifier at 8,
    /// state at 12, priority at 16 and role at 20.
    /// </summary>
    internal static unsafe bool GetRstpPortEnabled(OmneoRstpPortStateInformation* information)
    {
        // Any nonzero byte counts as enabled.
        return *((byte*)information + 4) != 0;
    }

    internal static unsafe uint GetRstpPortIdentifier(OmneoRstpPortStateInformation* information)
    {
        return *(uint*)((byte*)information + 8);
    }

    internal static unsafe OmneoRstpPortState GetRstpPortState(OmneoRstpPortStateInformation* information)
    {
        // The int at offset 12 is cast to the enum without checking that it names a defined
        // member.
        return (OmneoRstpPortState)(*(int*)((byte*)information + 12));
    }

    internal static unsafe uint GetRstpPortPriority(OmneoRstpPortStateInformation* information)
    {
        return *(uint*)((byte*)information + 16);
    }

    internal static unsafe OmneoRstpPortRole GetRstpPortRole(OmneoRstpPortStateInformation* information)
    {
        // Read the same way as the state, from the int at offset 20.
        return (OmneoRstpPortRole)(*(int*)((byte*)information + 20));
    }
}
