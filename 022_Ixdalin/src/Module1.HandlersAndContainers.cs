/*
 * Static helpers that work directly on native memory laid out as pointer-headed records. Cursors
 * move by adding a fixed byte stride to the pointer in their first word. Container records keep
 * the pointer to element 0 in their first word, so begin, indexed access and iterator creation all
 * read that word. Element storage comes from AllocateRawBlock and goes back through FreeRawBlock,
 * with an element size of 8 for the handler-pointer vectors and 24 for the record vectors. Each
 * event-handler delegate is torn down by its per-kind Register call, followed by an 8-byte delete
 * when bit 0 of the flags is set. Many of the remaining members only hand back one of their
 * arguments.
 */
using System.Runtime.InteropServices;

internal partial class Module1
{
	/// <summary>
	/// Moves the cursor one element forward by adding 24 bytes to the pointer stored in its first
	/// word, then returns the same cursor so calls can be chained. There is no end check, so a step
	/// from the last element lands one stride past it.
	/// </summary>
	internal static unsafe PortStateIterator* AdvanceJhCursor(PortStateIterator* self)
	{
		*(byte**)self += 24;
		return self;
	}

	/// <summary>
	/// Same in-place step with a 64-byte stride; two calls on a cursor at address A leave it at A +
	/// 128.
	/// </summary>
	internal static unsafe SubdomainIterator* AdvanceJkCursor(SubdomainIterator* self)
	{
		*(byte**)self += 64;
		return self;
	}

	/// <summary>
	/// Same in-place step with a 96-byte stride; one call on a cursor at A leaves it at A + 96.
	/// </summary>
	internal static unsafe UnicastDeviceIterator* AdvanceJnCursor(UnicastDeviceIterator* self)
	{
		*(byte**)self += 96;
		return self;
	}

	/// <summary>
	/// Read-only counterpart of AdvanceJhCursor with the same 24-byte stride, so a const and a
	/// non-const cursor over the same storage stay in step.
	/// </summary>
	internal static unsafe PortStateConstIterator* AdvanceJgCursor(PortStateConstIterator* self)
	{
		*(byte**)self += 24;
		return self;
	}

	/// <summary>
	/// Read-only counterpart of AdvanceJkCursor; the stride must stay 64 so both walk the same
	/// elements.
	/// </summary>
	internal static unsafe SubdomainConstIterator* AdvanceJjCursor(SubdomainConstIterator* self)
	{
		*(byte**)self += 64;
		return self;
	}

	/// <summary>
	/// Read-only counterpart of AdvanceJnCursor; the stride must stay 96 so both walk the same
	/// elements.
	/// </summary>
	internal static unsafe UnicastDeviceConstIterator* AdvanceJmCursor(UnicastDeviceConstIterator* self)
	{
		*(byte**)self += 96;
		return self;
	}

	/// <summary>
	/// Works as an assignment that copies nothing: other is ignored and self comes back unchanged.
	/// </summary>
	internal static unsafe OmneoArniHelper.IOmneoArniNotificationEventHandler* ReturnArniNotificationHandler(OmneoArniHelper.IOmneoArniNotificationEventHandler* self, OmneoArniHelper.IOmneoArniNotificationEventHandler* other)
	{
		return self;
	}

	internal static unsafe OmneoArniHelper.EventHandlerDelegate* ChainArniEventHandler(OmneoArniHelper.EventHandlerDelegate* self, OmneoArniHelper.EventHandlerDelegate* other)
	{
		// Passes both delegates to RemoveEventHandlerChain, reinterpreted at their base address as
		// the shared OcfHostInterfaceEventHelper.IEventHandler type that every helper kind in this
		// document passes. Self is returned so the call can serve as the value of an assignment.
		RemoveEventHandlerChain((OcfHostInterfaceEventHelper.IEventHandler*)self, (OcfHostInterfaceEventHelper.IEventHandler*)other);
		return self;
	}

	internal static unsafe void* DisposeArniEventHandler(OmneoArniHelper.EventHandlerDelegate* self, uint flags)
	{
		// RegisterArniHandler runs before any memory is released, so it still sees a live object.
		RegisterArniHandler(self);
		// Bit 0 of flags decides whether the storage is also freed. With flags 0 the object is
		// only torn down; with flags 1 it is then deleted with a size of 8 bytes.
		if ((flags & 1u) != 0)
		{
			delete(self, 8ul);
		}
		// The returned address is self even after deletion, so when bit 0 was set the pointer must
		// not be dereferenced.
		return self;
	}

	/// <summary>
	/// Assignment-shaped no-op on the helper handle: other is ignored and self is returned
	/// untouched.
	/// </summary>
	internal static unsafe OmneoArniHelper.OmneoArniHelper* ReturnOmneoArniHandle(OmneoArniHelper.OmneoArniHelper* self, OmneoArniHelper.OmneoArniHelper* other)
	{
		return self;
	}

	internal static unsafe OmneoArniHelper.OmneoArniHelper* ReturnOmneoArniHandleAlt(OmneoArniHelper.OmneoArniHelper* self, OmneoArniHelper.OmneoArniHelper* other)
	{
		return self;
	}

	internal static unsafe OmneoBridgeHelper.IOmneoBridgeNotificationEventHandler* ReturnBridgeNotificationHandler(OmneoBridgeHelper.IOmneoBridgeNotificationEventHandler* self, OmneoBridgeHelper.IOmneoBridgeNotificationEventHandler* other)
	{
		return self;
	}

	internal static unsafe OmneoBridgeHelper.EventHandlerDelegate* ChainBridgeEventHandler(OmneoBridgeHelper.EventHandlerDelegate* self, OmneoBridgeHelper.EventHandlerDelegate* other)
	{
		// Same teardown hand-off as ChainArniEventHandler, applied to the bridge delegate through
		// the shared IEventHandler view.
		RemoveEventHandlerChain((OcfHostInterfaceEventHelper.IEventHandler*)self, (OcfHostInterfaceEventHelper.IEventHandler*)other);
		return self;
	}

	internal static unsafe void* DisposeBridgeEventHandler(OmneoBridgeHelper.EventHandlerDelegate* self, uint flags)
	{
		// Runs RegisterBridgeHandler on the still-live object. The optional 8-byte delete below
		// depends only on bit 0 of flags, and the returned self must not be dereferenced if that
		// delete ran.
		RegisterBridgeHandler(self);
		if ((flags & 1u) != 0)
		{
			delete(self, 8ul);
		}
		return self;
	}

	internal static unsafe OmneoBridgeHelper.OmneoBridgeHelper* ReturnOmneoBridgeHandle(OmneoBridgeHelper.OmneoBridgeHelper* self, OmneoBridgeHelper.OmneoBridgeHelper* other)
	{
		return self;
	}

	internal static unsafe OmneoBridgeHelper.OmneoBridgeHelper* ReturnOmneoBridgeHandleAlt(OmneoBridgeHelper.OmneoBridgeHelper* self, OmneoBridgeHelper.OmneoBridgeHelper* other)
	{
		return self;
	}

	/// <summary>
	/// Assignment-shaped no-op: the buffer at self is not modified and other is never read.
	/// </summary>
	internal static unsafe LocalVectorBase* ReturnMbBuffer(LocalVectorBase* self, LocalVectorBase* other)
	{
		return self;
	}

	internal static unsafe RemoteVectorBase* ReturnMhBuffer(RemoteVectorBase* self, RemoteVectorBase* other)
	{
		return self;
	}

	internal static unsafe LocalVectorAllocator* ReturnMnVector(LocalVectorAllocator* self, LocalVectorAllocator* other)
	{
		return self;
	}

	internal static unsafe RemoteVectorAllocator* ReturnMtVector(RemoteVectorAllocator* self, RemoteVectorAllocator* other)
	{
		return self;
	}

	/// <summary>
	/// Reports readiness unconditionally. The result is true for any self, including null, because
	/// the pointer is never read.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool IsNeighborDiscoveryReady(IOmneoNeighborDiscovery* self)
	{
		return true;
	}

	/// <summary>
	/// Leaves the discovery object exactly as it was; no state is touched.
	/// </summary>
	internal static unsafe void ResetNeighborDiscovery(IOmneoNeighborDiscovery* self)
	{
	}

	internal static unsafe OmneoNeighborDiscoveryHelper.IOmneoNeighborDiscoveryNotificationEventHandler* ReturnNeighborNotificationHandler(OmneoNeighborDiscoveryHelper.IOmneoNeighborDiscoveryNotificationEventHandler* self, OmneoNeighborDiscoveryHelper.IOmneoNeighborDiscoveryNotificationEventHandler* other)
	{
		return self;
	}

	internal static unsafe OmneoNeighborDiscoveryHelper.EventHandlerDelegate* ChainNeighborEventHandler(OmneoNeighborDiscoveryHelper.EventHandlerDelegate* self, OmneoNeighborDiscoveryHelper.EventHandlerDelegate* other)
	{
		// Same hand-off to RemoveEventHandlerChain as the other Chain helpers, here for the
		// neighbor-discovery delegate.
		RemoveEventHandlerChain((OcfHostInterfaceEventHelper.IEventHandler*)self, (OcfHostInterfaceEventHelper.IEventHandler*)other);
		return self;
	}

	internal static unsafe void* DisposeNeighborEventHandler(OmneoNeighborDiscoveryHelper.EventHandlerDelegate* self, uint flags)
	{
		// RegisterNeighborDiscoveryHandler runs before the optional delete. Flags with bit 0 set
		// (for example 1 or 3) free 8 bytes; flags 0 or 2 do not.
		RegisterNeighborDiscoveryHandler(self);
		if ((flags & 1u) != 0)
		{
			delete(self, 8ul);
		}
		return self;
	}

	internal static unsafe OmneoNeighborDiscoveryHelper.OmneoNeighborDiscoveryHelper* ReturnNeighborDiscoveryHandle(OmneoNeighborDiscoveryHelper.OmneoNeighborDiscoveryHelper* self, OmneoNeighborDiscoveryHelper.OmneoNeighborDiscoveryHelper* other)
	{
		return self;
	}

	internal static unsafe OmneoNeighborDiscoveryHelper.OmneoNeighborDiscoveryHelper* ReturnNeighborDiscoveryHandleAlt(OmneoNeighborDiscoveryHelper.OmneoNeighborDiscoveryHelper* self, OmneoNeighborDiscoveryHelper.OmneoNeighborDiscoveryHelper* other)
	{
		return self;
	}

	internal static unsafe OmneoAes67NodeHelper.IAes67NodeChangedEventHandler* ReturnAes67NodeChangedHandler(OmneoAes67NodeHelper.IAes67NodeChangedEventHandler* self, OmneoAes67NodeHelper.IAes67NodeChangedEventHandler* other)
	{
		return self;
	}

	internal static unsafe OmneoAes67NodeHelper.EventHandlerDelegate* ChainAes67EventHandler(OmneoAes67NodeHelper.EventHandlerDelegate* self, OmneoAes67NodeHelper.EventHandlerDelegate* other)
	{
		// Same hand-off to RemoveEventHandlerChain as the other Chain helpers, here for the
		// node-changed delegate.
		RemoveEventHandlerChain((OcfHostInterfaceEventHelper.IEventHandler*)self, (OcfHostInterfaceEventHelper.IEventHandler*)other);
		return self;
	}

	internal static unsafe void* DisposeAes67EventHandler(OmneoAes67NodeHelper.EventHandlerDelegate* self, uint flags)
	{
		// Teardown order: register first, then free 8 bytes only if bit 0 of flags is set.
		RegisterAes67NodeHandler(self);
		if ((flags & 1u) != 0)
		{
			delete(self, 8ul);
		}
		return self;
	}

	internal static unsafe OmneoAes67NodeHelper.OmneoAes67NodeHelper* ReturnOmneoAes67NodeHandle(OmneoAes67NodeHelper.OmneoAes67NodeHelper* self, OmneoAes67NodeHelper.OmneoAes67NodeHelper* other)
	{
		return self;
	}

	internal static unsafe OmneoAes67NodeHelper.OmneoAes67NodeHelper* ReturnOmneoAes67NodeHandleAlt(OmneoAes67NodeHelper.OmneoAes67NodeHelper* self, OmneoAes67NodeHelper.OmneoAes67NodeHelper* other)
	{
		return self;
	}

	internal static unsafe OmneoDanteNodeHelper.IDanteNodeChangedEventHandler* ReturnDanteNodeChangedHandler(OmneoDanteNodeHelper.IDanteNodeChangedEventHandler* self, OmneoDanteNodeHelper.IDanteNodeChangedEventHandler* other)
	{
		return self;
	}

	internal static unsafe OmneoDanteNodeHelper.EventHandlerDelegate* ChainDanteEventHandler(OmneoDanteNodeHelper.EventHandlerDelegate* self, OmneoDanteNodeHelper.EventHandlerDelegate* other)
	{
		// Same hand-off to RemoveEventHandlerChain as the other Chain helpers, for the Dante node
		// delegate.
		RemoveEventHandlerChain((OcfHostInterfaceEventHelper.IEventHandler*)self, (OcfHostInterfaceEventHelper.IEventHandler*)other);
		return self;
	}

	internal static unsafe void* DisposeDanteEventHandler(OmneoDanteNodeHelper.EventHandlerDelegate* self, uint flags)
	{
		// Register first, then an optional 8-byte delete controlled by bit 0 of flags; the
		// returned pointer is self in both cases.
		RegisterDanteNodeHandler(self);
		if ((flags & 1u) != 0)
		{
			delete(self, 8ul);
		}
		return self;
	}

	internal static unsafe OmneoDanteNodeHelper.OmneoDanteNodeHelper* ReturnOmneoDanteNodeHandle(OmneoDanteNodeHelper.OmneoDanteNodeHelper* self, OmneoDanteNodeHelper.OmneoDanteNodeHelper* other)
	{
		return self;
	}

	internal static unsafe OmneoDanteNodeHelper.OmneoDanteNodeHelper* ReturnOmneoDanteNodeHandleAlt(OmneoDanteNodeHelper.OmneoDanteNodeHelper* self, OmneoDanteNodeHelper.OmneoDanteNodeHelper* other)
	{
		return self;
	}

	/// <summary>
	/// Returns false without writing to clockStatuses, so the output record keeps whatever the
	/// caller placed there.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool TryGetPtpClockStatuses(IOmneoPTPClock* self, NativeRecord24Bytes02* clockStatuses)
	{
		return false;
	}

	/// <summary>
	/// Returns false and leaves clockStatus unwritten whatever clockId is passed, so a caller must
	/// not read the output after this call.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool TryGetPtpClockStatus(IOmneoPTPClock* self, PTPClockID clockId, ClockStatus* clockStatus)
	{
		return false;
	}

	/// <summary>
	/// Returns false and never writes subdomainName, so the caller's buffer is left unchanged.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool TryGetPtpSubdomainName(IOmneoPTPClock* self, PTPClockID clockId, BlockElement* subdomainName)
	{
		return false;
	}

	internal static unsafe IOmneoPTPClockEventHandler* ReturnPtpClockEventHandler(IOmneoPTPClockEventHandler* self, IOmneoPTPClockEventHandler* other)
	{
		return self;
	}

	internal static unsafe PointerAllocator* ReturnNaAllocator(PointerAllocator* self, PointerAllocator* other)
	{
		return self;
	}

	internal static unsafe OmneoPTPClockHelper.EventHandlerDelegate* ChainPtpClockEventHandler(OmneoPTPClockHelper.EventHandlerDelegate* self, OmneoPTPClockHelper.EventHandlerDelegate* other)
	{
		// Same hand-off to RemoveEventHandlerChain as the other Chain helpers, for the PTP clock
		// delegate.
		RemoveEventHandlerChain((OcfHostInterfaceEventHelper.IEventHandler*)self, (OcfHostInterfaceEventHelper.IEventHandler*)other);
		return self;
	}

	internal static unsafe void* DisposePtpClockEventHandler(OmneoPTPClockHelper.EventHandlerDelegate* self, uint flags)
	{
		// RegisterPtpClockHandler runs on the live object, then bit 0 of flags selects an 8-byte
		// delete.
		RegisterPtpClockHandler(self);
		if ((flags & 1u) != 0)
		{
			delete(self, 8ul);
		}
		return self;
	}

	internal static unsafe OmneoPTPClockHelper.OmneoPTPClockHelper* ReturnOmneoPtpClockHandle(OmneoPTPClockHelper.OmneoPTPClockHelper* self, OmneoPTPClockHelper.OmneoPTPClockHelper* other)
	{
		return self;
	}

	internal static unsafe OmneoPTPClockHelper.OmneoPTPClockHelper* ReturnOmneoPtpClockHandleAlt(OmneoPTPClockHelper.OmneoPTPClockHelper* self, OmneoPTPClockHelper.OmneoPTPClockHelper* other)
	{
		return self;
	}

	/// <summary>
	/// Two int cursors differ exactly when the pointers in their first words differ; the ints they
	/// point at are not compared.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool NfKeyNotEqual(IntIterator* self, IntIterator* _Right)
	{
		return *(int**)self != *(int**)_Right;
	}

	/// <summary>
	/// Advances by one int because the increment is applied to an int*, so a cursor at address P
	/// moves to P + 4.
	/// </summary>
	internal static unsafe IntIteratorBase* AdvanceNgIterator(IntIteratorBase* self)
	{
		*(int**)self += 1;
		return self;
	}

	/// <summary>
	/// Returns the address of the current element, not its value, so the caller can read or write
	/// through it.
	/// </summary>
	internal static unsafe int* ReadNgIteratorValue(IntIteratorBase* self)
	{
		return *(int**)self;
	}

	/// <summary>
	/// Copies the current position from the first word of self into result and returns result,
	/// leaving self unchanged.
	/// </summary>
	internal static unsafe IntIteratorBase* CopyNhIterator(NativeRecord24Bytes08* self, IntIteratorBase* result)
	{
		*(int**)result = *(int**)self;
		return result;
	}

	internal static unsafe void ReleaseNhIterator(NativeRecord24Bytes08* self)
	{
		ReleaseNhIteratorBase(self);
	}

	/// <summary>
	/// Reinterprets the same address with no offset applied, so the returned view shares the
	/// record's first word.
	/// </summary>
	internal static unsafe IOmneoPTPClockEventHandler*** CastNeIteratorToPtpClocks(NeIterator* self)
	{
		return (IOmneoPTPClockEventHandler***)self;
	}

	internal static unsafe IOmneoPTPClockEventHandler*** CastNeIteratorToPtpClocksAlt(NeIterator* self)
	{
		return (IOmneoPTPClockEventHandler***)self;
	}

	/// <summary>
	/// Plain reinterpretation at offset 0; any layout change in NeIterator or MzIterator must keep
	/// their first fields aligned for this to stay valid.
	/// </summary>
	internal static unsafe MzIterator* CastNeIteratorToMz(NeIterator* self)
	{
		return (MzIterator*)self;
	}

	internal static unsafe MzIterator* CastNeIteratorToMzAlt(NeIterator* self)
	{
		return (MzIterator*)self;
	}

	/// <summary>
	/// Same offset-0 reinterpretation, exposing the record through the PointerVectorBase view used
	/// by the Nb allocator helpers.
	/// </summary>
	internal static unsafe PointerVectorBase* CastNeIteratorToNb(NeIterator* self)
	{
		return (PointerVectorBase*)self;
	}

	internal static unsafe PointerVectorBase* CastNeIteratorToNbAlt(NeIterator* self)
	{
		return (PointerVectorBase*)self;
	}

	internal static unsafe void AssignNeIterator(NeIterator* self, NeIterator* _Right)
	{
	}

	internal static unsafe void ClearNeIterator(NeIterator* self)
	{
	}

	internal static unsafe void ResetNeAllocator(NeIterator* self, PointerVectorBase* _Al)
	{
	}

	internal static unsafe void ResetNeAllocatorAlt(NeIterator* self, PointerVectorBase* _Al)
	{
	}

	internal static unsafe void ConstructNiRange(NativeRecord24Bytes03* self, IOmneoPTPClockEventHandler** first, IOmneoPTPClockEventHandler** last)
	{
	}

	internal static unsafe void DestroyNiRange(NativeRecord24Bytes03* self, IOmneoPTPClockEventHandler** _First, IOmneoPTPClockEventHandler** _Last)
	{
	}

	/// <summary>
	/// Forwards the counted insert unchanged to InsertNiRangeHelperAt, which fills result. This
	/// method adds no checks of its own.
	/// </summary>
	internal static unsafe PointerIteratorBase* InsertNiValues(NativeRecord24Bytes03* self, PointerIteratorBase* result, PointerIterator _Where, ulong _Count, IOmneoPTPClockEventHandler** _Val)
	{
		InsertNiRangeHelperAt(self, result, _Where, _Count, _Val);
		return result;
	}

	/// <summary>
	/// Single-value insert, expressed as the counted form with a count of 1.
	/// </summary>
	internal static unsafe PointerIteratorBase* InsertNiValues(NativeRecord24Bytes03* self, PointerIteratorBase* result, PointerIterator _Where, IOmneoPTPClockEventHandler** _Val)
	{
		InsertNiRangeHelperAt(self, result, _Where, 1ul, _Val);
		return result;
	}

	/// <summary>
	/// The container's first word is the pointer to element 0, so begin is a single load. For a
	/// container that has no storage, it yields whatever value that word holds.
	/// </summary>
	internal static unsafe IOmneoPTPClockEventHandler** ReturnNiBegin(NativeRecord24Bytes03* self)
	{
		return *(IOmneoPTPClockEventHandler***)self;
	}

	internal static unsafe IOmneoPTPClockEventHandler** ReturnNiBeginAlt(NativeRecord24Bytes03* self)
	{
		return *(IOmneoPTPClockEventHandler***)self;
	}

	/// <summary>
	/// Indexes by element, not by byte. With begin at B and _Pos 3 the result is B plus three
	/// pointer slots, which is 24 bytes on a 64-bit process. _Pos is not checked against the size.
	/// </summary>
	internal static unsafe IOmneoPTPClockEventHandler** ReturnNiAtPosition(NativeRecord24Bytes03* self, ulong _Pos)
	{
		return *(IOmneoPTPClockEventHandler***)self + _Pos;
	}

	internal static unsafe IOmneoPTPClockEventHandler** ReturnNiAtPositionAlt(NativeRecord24Bytes03* self, ulong _Pos)
	{
		return *(IOmneoPTPClockEventHandler***)self + _Pos;
	}

	/// <summary>
	/// Returns result untouched; self is never read.
	/// </summary>
	internal static unsafe PointerAllocator* ReturnNiAllocator(NativeRecord24Bytes03* self, PointerAllocator* result)
	{
		return result;
	}

	/// <summary>
	/// 2305843009213693951 is ulong.MaxValue / 8 rounded down, the largest element count whose byte
	/// size at 8 bytes per element still fits in 64 bits.
	/// </summary>
	internal static unsafe ulong NiMaxSize(NativeRecord24Bytes03* self)
	{
		return 2305843009213693951ul;
	}

	/// <summary>
	/// Fills result through ConstructNjRange and returns it.
	/// </summary>
	internal static unsafe NativeRecord8Bytes11* ReturnNjIterator(NativeRecord24Bytes03* self, NativeRecord8Bytes11* result)
	{
		ConstructNjRange(self, result);
		return result;
	}

	/// <summary>
	/// Same shape as ReturnNjIterator, but fills result through DestroyNjRange instead.
	/// </summary>
	internal static unsafe NativeRecord8Bytes11* ReturnNjIteratorAlt(NativeRecord24Bytes03* self, NativeRecord8Bytes11* result)
	{
		DestroyNjRange(self, result);
		return result;
	}

	/// <summary>
	/// Delegates to ReturnLlIteratorBase to fill result.
	/// </summary>
	internal static unsafe PointerIterator* ReturnLlIterator(NativeRecord24Bytes03* self, PointerIterator* result)
	{
		ReturnLlIteratorBase(self, result);
		return result;
	}

	/// <summary>
	/// Produces the begin iterator by copying the container's first word via ReadNiFirstPointer.
	/// </summary>
	internal static unsafe PointerIterator* ReturnLlIteratorAlt(NativeRecord24Bytes03* self, PointerIterator* result)
	{
		ReadNiFirstPointer(self, result);
		return result;
	}

	/// <summary>
	/// Copies the element-0 pointer from the container into the iterator's first word, giving an
	/// iterator at begin.
	/// </summary>
	internal static unsafe PointerIterator* ReadNiFirstPointer(NativeRecord24Bytes03* self, PointerIterator* result)
	{
		*(void**)result = *(void**)self;
		return result;
	}

	internal static unsafe PointerIteratorBase* ReadNiFirstPointer(NativeRecord24Bytes03* self, PointerIteratorBase* result)
	{
		*(void**)result = *(void**)self;
		return result;
	}

	/// <summary>
	/// Release is handed entirely to ReleaseNiAllocator.
	/// </summary>
	internal static unsafe void ReleaseNiIterator(NativeRecord24Bytes03* self)
	{
		ReleaseNiAllocator(self);
	}

	/// <summary>
	/// Unlike the InsertNiValues overloads, this routes through InsertNiRangeHelper rather than
	/// InsertNiRangeHelperAt.
	/// </summary>
	internal static unsafe PointerIteratorBase* InsertNiValuesAt(NativeRecord24Bytes03* self, PointerIteratorBase* result, PointerIterator _Where, IOmneoPTPClockEventHandler** _Val)
	{
		InsertNiRangeHelper(self, result, _Where, _Val);
		return result;
	}

	/// <summary>
	/// Offset-0 reinterpretation of the same address; the four CastNdToMz variants are identical.
	/// </summary>
	internal static unsafe MzIterator* CastNdToMz(NdIterator* self)
	{
		return (MzIterator*)self;
	}

	internal static unsafe MzIterator* CastNdToMzAlt(NdIterator* self)
	{
		return (MzIterator*)self;
	}

	internal static unsafe MzIterator* CastNdToMzAlt2(NdIterator* self)
	{
		return (MzIterator*)self;
	}

	internal static unsafe MzIterator* CastNdToMzAlt3(NdIterator* self)
	{
		return (MzIterator*)self;
	}

	/// <summary>
	/// Offset-0 reinterpretation into the PointerVectorBase view; the four variants are identical.
	/// </summary>
	internal static unsafe PointerVectorBase* CastNdToNb(NdIterator* self)
	{
		return (PointerVectorBase*)self;
	}

	internal static unsafe PointerVectorBase* CastNdToNbAlt(NdIterator* self)
	{
		return (PointerVectorBase*)self;
	}

	internal static unsafe PointerVectorBase* CastNdToNbAlt2(NdIterator* self)
	{
		return (PointerVectorBase*)self;
	}

	internal static unsafe PointerVectorBase* CastNdToNbAlt3(NdIterator* self)
	{
		return (PointerVectorBase*)self;
	}

	/// <summary>
	/// Same ulong.MaxValue / 8 bound as NiMaxSize; tag is ignored.
	/// </summary>
	internal static unsafe ulong NbMaxSize(PointerVectorBase* self, NullAllocatorTag tag)
	{
		return 2305843009213693951ul;
	}

	/// <summary>
	/// Frees with an element size of 8, matching AllocateNbBlock, so blocks from either allocate
	/// overload can be returned here.
	/// </summary>
	internal static unsafe void FreeNbBlock(PointerVectorBase* self, IOmneoPTPClockEventHandler** _Ptr, ulong _Count)
	{
		FreeRawBlock(_Ptr, _Count, 8ul);
	}

	/// <summary>
	/// _Hint and tag are ignored. The request passes _Count and the 8-byte slot size to
	/// AllocateRawBlock.
	/// </summary>
	internal static unsafe IOmneoPTPClockEventHandler** AllocateNbBlock(PointerVectorBase* self, ulong _Count, void* _Hint, NullAllocatorTag tag)
	{
		return (IOmneoPTPClockEventHandler**)AllocateRawBlock(_Count, 8ul, true);
	}

	internal static unsafe IOmneoPTPClockEventHandler** AllocateNbBlock(PointerVectorBase* self, ulong _Count)
	{
		return (IOmneoPTPClockEventHandler**)AllocateRawBlock(_Count, 8ul, true);
	}

	/// <summary>
	/// Assignment-shaped no-op returning self; _Right is never read.
	/// </summary>
	internal static unsafe PointerVectorBase* ReturnNbIterator(PointerVectorBase* self, PointerVectorBase* _Right)
	{
		return self;
	}

	internal static unsafe PointerVectorBase* ReturnNbIteratorAlt(PointerVectorBase* self, PointerVectorBase* _Right)
	{
		return self;
	}

	internal static unsafe PointerVectorBase* ReturnNbIteratorAlt2(PointerVectorBase* self, PointerVectorBase* _Right)
	{
		return self;
	}

	internal static unsafe PointerVectorBase* InitializeNbAllocator(PointerVectorBase* self, PointerVectorBase* _Right)
	{
		return self;
	}

	internal static unsafe PointerVectorBase* InitializeNbAllocator(PointerVectorBase* self)
	{
		return self;
	}

	/// <summary>
	/// Returns the address it was given, acting as an address-of helper.
	/// </summary>
	internal static unsafe IOmneoPTPClockEventHandler** ReturnNbValue(PointerVectorBase* self, IOmneoPTPClockEventHandler** _Val)
	{
		return _Val;
	}

	internal static unsafe IOmneoPTPClockEventHandler** ReturnNbValueAlt(PointerVectorBase* self, IOmneoPTPClockEventHandler** _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Returns result untouched, with no copy from self.
	/// </summary>
	internal static unsafe PointerVectorBase* ReturnNbAllocatorRef(PointerVectorBase* self, PointerVectorBase* result, NullAllocatorTag tag)
	{
		return result;
	}

	/// <summary>
	/// Same ulong.MaxValue / 8 bound as the Nb and Ni containers.
	/// </summary>
	internal static unsafe ulong NaMaxSize(PointerAllocator* self)
	{
		return 2305843009213693951ul;
	}

	/// <summary>
	/// hint is ignored; the call is the same 8-byte-slot allocation the Nb allocator makes.
	/// </summary>
	internal static unsafe IOmneoPTPClockEventHandler** AllocateNaBlock(PointerAllocator* self, ulong _Count, void* hint)
	{
		return (IOmneoPTPClockEventHandler**)AllocateRawBlock(_Count, 8ul, true);
	}

	internal static unsafe IOmneoPTPClockEventHandler** AllocateNaBlock(PointerAllocator* self, ulong _Count)
	{
		return (IOmneoPTPClockEventHandler**)AllocateRawBlock(_Count, 8ul, true);
	}

	/// <summary>
	/// The element size of 8 must match the allocate side for the block to be returned correctly.
	/// </summary>
	internal static unsafe void FreeNaBlock(PointerAllocator* self, IOmneoPTPClockEventHandler** _Ptr, ulong _Count)
	{
		FreeRawBlock(_Ptr, _Count, 8ul);
	}

	internal static unsafe PointerAllocator* InitializeNaAllocator(PointerAllocator* self, PointerAllocator* other)
	{
		return self;
	}

	internal static unsafe PointerAllocator* InitializeNaAllocator(PointerAllocator* self)
	{
		return self;
	}

	internal static unsafe IOmneoPTPClockEventHandler** ReturnNaValue(PointerAllocator* self, IOmneoPTPClockEventHandler** _Val)
	{
		return _Val;
	}

	internal static unsafe IOmneoPTPClockEventHandler** ReturnNaValueAlt(PointerAllocator* self, IOmneoPTPClockEventHandler** _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Two pointer iterators differ exactly when their stored positions differ.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool LlKeyNotEqual(PointerIterator* self, PointerIterator* _Right)
	{
		return *(void**)self != *(void**)_Right;
	}

	/// <summary>
	/// Moves one handler-pointer slot forward, 8 bytes on a 64-bit process.
	/// </summary>
	internal static unsafe PointerIteratorBase* AdvanceLmIterator(PointerIteratorBase* self)
	{
		*(IOmneoPTPClockEventHandler***)self += 1;
		return self;
	}

	/// <summary>
	/// Returns the current slot's address, through which the handler pointer can be read or
	/// replaced.
	/// </summary>
	internal static unsafe IOmneoPTPClockEventHandler** ReadLmIteratorValue(PointerIteratorBase* self)
	{
		return *(IOmneoPTPClockEventHandler***)self;
	}

	/// <summary>
	/// Offset-0 reinterpretation exposing the record's first word as the pointer to its first
	/// element.
	/// </summary>
	internal static unsafe NativeRecord24Bytes05** CastMxToNm(MxVector* self)
	{
		return (NativeRecord24Bytes05**)self;
	}

	internal static unsafe NativeRecord24Bytes05** CastMxToNmAlt(MxVector* self)
	{
		return (NativeRecord24Bytes05**)self;
	}

	/// <summary>
	/// Plain reinterpretation with no offset; MxVector and MsIterator must share their leading
	/// layout.
	/// </summary>
	internal static unsafe MsIterator* CastMxToMs(MxVector* self)
	{
		return (MsIterator*)self;
	}

	internal static unsafe MsIterator* CastMxToMsAlt(MxVector* self)
	{
		return (MsIterator*)self;
	}

	internal static unsafe VectorAllocatorBase* CastMxToMu(MxVector* self)
	{
		return (VectorAllocatorBase*)self;
	}

	internal static unsafe VectorAllocatorBase* CastMxToMuAlt(MxVector* self)
	{
		return (VectorAllocatorBase*)self;
	}

	internal static unsafe void AssignMxVector(MxVector* self, MxVector* _Right)
	{
	}

	internal static unsafe void ClearMxVector(MxVector* self)
	{
	}

	internal static unsafe void ResetMxAllocator(MxVector* self, VectorAllocatorBase* _Al)
	{
	}

	internal static unsafe void ResetMxAllocatorAlt(MxVector* self, VectorAllocatorBase* _Al)
	{
	}

	internal static unsafe void ConstructNnRange(NativeRecord24Bytes12* self, NativeRecord24Bytes05* first, NativeRecord24Bytes05* last)
	{
	}

	/// <summary>
	/// Forwards the counted insert to InsertNnRangeHelper, which fills result.
	/// </summary>
	internal static unsafe RemoteIteratorOffsetBase* InsertNnValues(NativeRecord24Bytes12* self, RemoteIteratorOffsetBase* result, RemoteIteratorOffset _Where, ulong _Count, NativeRecord24Bytes05* _Val)
	{
		InsertNnRangeHelper(self, result, _Where, _Count, _Val);
		return result;
	}

	/// <summary>
	/// Single-value insert, expressed as the counted form with a count of 1.
	/// </summary>
	internal static unsafe RemoteIteratorOffsetBase* InsertNnValues(NativeRecord24Bytes12* self, RemoteIteratorOffsetBase* result, RemoteIteratorOffset _Where, NativeRecord24Bytes05* _Val)
	{
		InsertNnRangeHelper(self, result, _Where, 1ul, _Val);
		return result;
	}

	/// <summary>
	/// begin is the pointer stored in the first word.
	/// </summary>
	internal static unsafe NativeRecord24Bytes05* ReturnNnBegin(NativeRecord24Bytes12* self)
	{
		return *(NativeRecord24Bytes05**)self;
	}

	internal static unsafe NativeRecord24Bytes05* ReturnNnBeginAlt(NativeRecord24Bytes12* self)
	{
		return *(NativeRecord24Bytes05**)self;
	}

	/// <summary>
	/// Pointer arithmetic scales _Pos by the element size, so _Pos 2 lands two whole records past
	/// begin. No bounds check is made.
	/// </summary>
	internal static unsafe NativeRecord24Bytes05* ReturnNnAtPosition(NativeRecord24Bytes12* self, ulong _Pos)
	{
		return *(NativeRecord24Bytes05**)self + _Pos;
	}

	internal static unsafe NativeRecord24Bytes05* ReturnNnAtPositionAlt(NativeRecord24Bytes12* self, ulong _Pos)
	{
		return *(NativeRecord24Bytes05**)self + _Pos;
	}

	/// <summary>
	/// Returns result untouched; self is never read.
	/// </summary>
	internal static unsafe RemoteVectorAllocator* ReturnMtPointer(NativeRecord24Bytes12* self, RemoteVectorAllocator* result)
	{
		return result;
	}

	/// <summary>
	/// 768614336404564650 is ulong.MaxValue / 24 rounded down (the remainder is 15), the largest
	/// count whose byte size at 24 bytes per element fits in 64 bits.
	/// </summary>
	internal static unsafe ulong NnMaxSize(NativeRecord24Bytes12* self)
	{
		return 768614336404564650ul;
	}

	/// <summary>
	/// Fills result through ConstructNoRange.
	/// </summary>
	internal static unsafe NativeRecord8Bytes18* ReturnNoIterator(NativeRecord24Bytes12* self, NativeRecord8Bytes18* result)
	{
		ConstructNoRange(self, result);
		return result;
	}

	/// <summary>
	/// Same shape as ReturnNoIterator, but fills result through DestroyNoRange.
	/// </summary>
	internal static unsafe NativeRecord8Bytes18* ReturnNoIteratorAlt(NativeRecord24Bytes12* self, NativeRecord8Bytes18* result)
	{
		DestroyNoRange(self, result);
		return result;
	}

	internal static unsafe RemoteIteratorOffset* ReturnLoIterator(NativeRecord24Bytes12* self, RemoteIteratorOffset* result)
	{
		ReturnLoIteratorBase(self, result);
		return result;
	}

	/// <summary>
	/// Produces the begin iterator by copying the container's first word via ReadNnFirstPointer.
	/// </summary>
	internal static unsafe RemoteIteratorOffset* ReturnLoIteratorAlt(NativeRecord24Bytes12* self, RemoteIteratorOffset* result)
	{
		ReadNnFirstPointer(self, result);
		return result;
	}

	/// <summary>
	/// Copies the element-0 pointer into the iterator's first word.
	/// </summary>
	internal static unsafe RemoteIteratorOffset* ReadNnFirstPointer(NativeRecord24Bytes12* self, RemoteIteratorOffset* result)
	{
		*(void**)result = *(void**)self;
		return result;
	}

	internal static unsafe RemoteIteratorOffsetBase* ReadNnFirstPointer(NativeRecord24Bytes12* self, RemoteIteratorOffsetBase* result)
	{
		*(void**)result = *(void**)self;
		return result;
	}

	internal static unsafe void ReleaseNnIterator(NativeRecord24Bytes12* self)
	{
		ReleaseNnAllocator(self);
	}

	/// <summary>
	/// Routes through InsertNnRangeHelperAt, unlike the InsertNnValues overloads, which use
	/// InsertNnRangeHelper.
	/// </summary>
	internal static unsafe RemoteIteratorOffsetBase* InsertNnValuesAt(NativeRecord24Bytes12* self, RemoteIteratorOffsetBase* result, RemoteIteratorOffset _Where, NativeRecord24Bytes05* _Val)
	{
		InsertNnRangeHelperAt(self, result, _Where, _Val);
		return result;
	}

	/// <summary>
	/// Offset-0 reinterpretation; all four CastMwToMs variants are identical.
	/// </summary>
	internal static unsafe MsIterator* CastMwToMs(MwIterator* self)
	{
		return (MsIterator*)self;
	}

	internal static unsafe MsIterator* CastMwToMsAlt(MwIterator* self)
	{
		return (MsIterator*)self;
	}

	internal static unsafe MsIterator* CastMwToMsAlt2(MwIterator* self)
	{
		return (MsIterator*)self;
	}

	internal static unsafe MsIterator* CastMwToMsAlt3(MwIterator* self)
	{
		return (MsIterator*)self;
	}

	/// <summary>
	/// Offset-0 reinterpretation into the allocator view; all four variants are identical.
	/// </summary>
	internal static unsafe VectorAllocatorBase* CastMwToMu(MwIterator* self)
	{
		return (VectorAllocatorBase*)self;
	}

	internal static unsafe VectorAllocatorBase* CastMwToMuAlt(MwIterator* self)
	{
		return (VectorAllocatorBase*)self;
	}

	internal static unsafe VectorAllocatorBase* CastMwToMuAlt2(MwIterator* self)
	{
		return (VectorAllocatorBase*)self;
	}

	internal static unsafe VectorAllocatorBase* CastMwToMuAlt3(MwIterator* self)
	{
		return (VectorAllocatorBase*)self;
	}

	/// <summary>
	/// Same ulong.MaxValue / 24 bound as NnMaxSize; tag is ignored.
	/// </summary>
	internal static unsafe ulong MuMaxSize(VectorAllocatorBase* self, NullAllocatorTag tag)
	{
		return 768614336404564650ul;
	}

	/// <summary>
	/// Frees with the 24-byte element size used by AllocateMuBlock.
	/// </summary>
	internal static unsafe void FreeMuBlock(VectorAllocatorBase* self, NativeRecord24Bytes05* _Ptr, ulong _Count)
	{
		FreeRawBlock(_Ptr, _Count, 24ul);
	}

	/// <summary>
	/// _Hint and tag are ignored. The request passes _Count and a 24-byte element size to
	/// AllocateRawBlock.
	/// </summary>
	internal static unsafe NativeRecord24Bytes05* AllocateMuBlock(VectorAllocatorBase* self, ulong _Count, void* _Hint, NullAllocatorTag tag)
	{
		return (NativeRecord24Bytes05*)AllocateRawBlock(_Count, 24ul, true);
	}

	internal static unsafe NativeRecord24Bytes05* AllocateMuBlock(VectorAllocatorBase* self, ulong _Count)
	{
		return (NativeRecord24Bytes05*)AllocateRawBlock(_Count, 24ul, true);
	}

	internal static unsafe VectorAllocatorBase* ReturnMuIterator(VectorAllocatorBase* self, VectorAllocatorBase* _Right)
	{
		return self;
	}

	internal static unsafe VectorAllocatorBase* ReturnMuIteratorAlt(VectorAllocatorBase* self, VectorAllocatorBase* _Right)
	{
		return self;
	}

	internal static unsafe VectorAllocatorBase* ReturnMuIteratorAlt2(VectorAllocatorBase* self, VectorAllocatorBase* _Right)
	{
		return self;
	}

	internal static unsafe VectorAllocatorBase* InitializeMuAllocator(VectorAllocatorBase* self, VectorAllocatorBase* _Right)
	{
		return self;
	}

	internal static unsafe VectorAllocatorBase* InitializeMuAllocator(VectorAllocatorBase* self)
	{
		return self;
	}

	/// <summary>
	/// Returns the address it was given, acting as an address-of helper.
	/// </summary>
	internal static unsafe NativeRecord24Bytes05* ReturnMuValue(VectorAllocatorBase* self, NativeRecord24Bytes05* _Val)
	{
		return _Val;
	}

	internal static unsafe NativeRecord24Bytes05* ReturnMuValueAlt(VectorAllocatorBase* self, NativeRecord24Bytes05* _Val)
	{
		return _Val;
	}

	internal static unsafe VectorAllocatorBase* ReturnMuAllocatorRef(VectorAllocatorBase* self, VectorAllocatorBase* result, NullAllocatorTag tag)
	{
		return result;
	}

	/// <summary>
	/// Same ulong.MaxValue / 24 bound as the other 24-byte containers.
	/// </summary>
	internal static unsafe ulong MtMaxSize(RemoteVectorAllocator* self)
	{
		return 768614336404564650ul;
	}

	/// <summary>
	/// hint is ignored; the allocation matches AllocateMuBlock, with a 24-byte element size.
	/// </summary>
	internal static unsafe NativeRecord24Bytes05* AllocateMtBlock(RemoteVectorAllocator* self, ulong _Count, void* hint)
	{
		return (NativeRecord24Bytes05*)AllocateRawBlock(_Count, 24ul, true);
	}

	internal static unsafe NativeRecord24Bytes05* AllocateMtBlock(RemoteVectorAllocator* self, ulong _Count)
	{
		return (NativeRecord24Bytes05*)AllocateRawBlock(_Count, 24ul, true);
	}

	/// <summary>
	/// The element size of 24 must match the allocate side.
	/// </summary>
	internal static unsafe void FreeMtBlock(RemoteVectorAllocator* self, NativeRecord24Bytes05* _Ptr, ulong _Count)
	{
		FreeRawBlock(_Ptr, _Count, 24ul);
	}

	internal static unsafe RemoteVectorAllocator* InitializeMtAllocator(RemoteVectorAllocator* self, RemoteVectorAllocator* other)
	{
		return self;
	}

	internal static unsafe RemoteVectorAllocator* InitializeMtAllocator(RemoteVectorAllocator* self)
	{
		return self;
	}

	internal static unsafe NativeRecord24Bytes05* ReturnMtValue(RemoteVectorAllocator* self, NativeRecord24Bytes05* _Val)
	{
		return _Val;
	}

	internal static unsafe NativeRecord24Bytes05* ReturnMtValueAlt(RemoteVectorAllocator* self, NativeRecord24Bytes05* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Offset-0 reinterpretation exposing the first word as the element-0 pointer.
	/// </summary>
	internal static unsafe NativeRecord24Bytes04** CastMrToNr(MrVector* self)
	{
		return (NativeRecord24Bytes04**)self;
	}

	internal static unsafe NativeRecord24Bytes04** CastMrToNrAlt(MrVector* self)
	{
		return (NativeRecord24Bytes04**)self;
	}

	internal static unsafe MmIterator* CastMrToMm(MrVector* self)
	{
		return (MmIterator*)self;
	}

	internal static unsafe MmIterator* CastMrToMmAlt(MrVector* self)
	{
		return (MmIterator*)self;
	}

	internal static unsafe MoAllocator* CastMrToMo(MrVector* self)
	{
		return (MoAllocator*)self;
	}

	internal static unsafe MoAllocator* CastMrToMoAlt(MrVector* self)
	{
		return (MoAllocator*)self;
	}

	internal static unsafe void AssignMrVector(MrVector* self, MrVector* _Right)
	{
	}

	internal static unsafe void ClearMrVector(MrVector* self)
	{
	}

	internal static unsafe void ResetMrAllocator(MrVector* self, MoAllocator* _Al)
	{
	}

	internal static unsafe void ResetMrAllocatorAlt(MrVector* self, MoAllocator* _Al)
	{
	}

	internal static unsafe void ConstructNsRange(NativeRecord24Bytes11* self, NativeRecord24Bytes04* first, NativeRecord24Bytes04* last)
	{
	}

	/// <summary>
	/// Forwards the counted insert to InsertNsRangeHelperAt, which fills result.
	/// </summary>
	internal static unsafe LocalIteratorOffsetBase* InsertNsValues(NativeRecord24Bytes11* self, LocalIteratorOffsetBase* result, LocalIteratorOffset _Where, ulong _Count, NativeRecord24Bytes04* _Val)
	{
		InsertNsRangeHelperAt(self, result, _Where, _Count, _Val);
		return result;
	}

	/// <summary>
	/// Single-value insert, expressed as the counted form with a count of 1.
	/// </summary>
	internal static unsafe LocalIteratorOffsetBase* InsertNsValues(NativeRecord24Bytes11* self, LocalIteratorOffsetBase* result, LocalIteratorOffset _Where, NativeRecord24Bytes04* _Val)
	{
		InsertNsRangeHelperAt(self, result, _Where, 1ul, _Val);
		return result;
	}

	internal static unsafe NativeRecord24Bytes04* ReturnNsBegin(NativeRecord24Bytes11* self)
	{
		return *(NativeRecord24Bytes04**)self;
	}

	internal static unsafe NativeRecord24Bytes04* ReturnNsBeginAlt(NativeRecord24Bytes11* self)
	{
		return *(NativeRecord24Bytes04**)self;
	}

	/// <summary>
	/// Scales _Pos by the record size, so _Pos 1 is the record right after begin. No bounds check
	/// is made.
	/// </summary>
	internal static unsafe NativeRecord24Bytes04* ReturnNsAtPosition(NativeRecord24Bytes11* self, ulong _Pos)
	{
		return *(NativeRecord24Bytes04**)self + _Pos;
	}

	internal static unsafe NativeRecord24Bytes04* ReturnNsAtPositionAlt(NativeRecord24Bytes11* self, ulong _Pos)
	{
		return *(NativeRecord24Bytes04**)self + _Pos;
	}

	internal static unsafe LocalVectorAllocator* ReturnNsAllocator(NativeRecord24Bytes11* self, LocalVectorAllocator* result)
	{
		return result;
	}

	/// <summary>
	/// Same ulong.MaxValue / 24 bound as the other 24-byte containers.
	/// </summary>
	internal static unsafe ulong NsMaxSize(NativeRecord24Bytes11* self)
	{
		return 768614336404564650ul;
	}

	/// <summary>
	/// Fills result through ConstructNtRange.
	/// </summary>
	internal static unsafe NativeRecord8Bytes17* ReturnNtIterator(NativeRecord24Bytes11* self, NativeRecord8Bytes17* result)
	{
		ConstructNtRange(self, result);
		return result;
	}

	/// <summary>
	/// Same shape as ReturnNtIterator, but fills result through DestroyNtRange.
	/// </summary>
	internal static unsafe NativeRecord8Bytes17* ReturnNtIteratorAlt(NativeRecord24Bytes11* self, NativeRecord8Bytes17* result)
	{
		DestroyNtRange(self, result);
		return result;
	}

	internal static unsafe LocalIteratorOffset* ReturnLrIterator(NativeRecord24Bytes11* self, LocalIteratorOffset* result)
	{
		ReturnLrIteratorBase(self, result);
		return result;
	}

	/// <summary>
	/// Produces the begin iterator by copying the container's first word via ReadNsFirstPointer.
	/// </summary>
	internal static unsafe LocalIteratorOffset* ReturnLrIteratorAlt(NativeRecord24Bytes11* self, LocalIteratorOffset* result)
	{
		ReadNsFirstPointer(self, result);
		return result;
	}

	/// <summary>
	/// Copies the element-0 pointer into the iterator's first word.
	/// </summary>
	internal static unsafe LocalIteratorOffset* ReadNsFirstPointer(NativeRecord24Bytes11* self, LocalIteratorOffset* result)
	{
		*(void**)result = *(void**)self;
		return result;
	}

	internal static unsafe LocalIteratorOffsetBase* ReadNsFirstPointer(NativeRecord24Bytes11* self, LocalIteratorOffsetBase* result)
	{
		*(void**)result = *(void**)self;
		return result;
	}

	internal static unsafe void ReleaseNsIterator(NativeRecord24Bytes11* self)
	{
		ReleaseNsAllocator(self);
	}

	/// <summary>
	/// Routes through InsertNsRangeHelper, unlike the InsertNsValues overloads, which use
	/// InsertNsRangeHelperAt.
	/// </summary>
	internal static unsafe LocalIteratorOffsetBase* InsertNsValuesAt(NativeRecord24Bytes11* self, LocalIteratorOffsetBase* result, LocalIteratorOffset _Where, NativeRecord24Bytes04* _Val)
	{
		InsertNsRangeHelper(self, result, _Where, _Val);
		return result;
	}

	/// <summary>
	/// Offset-0 reinterpretation; all four CastMqToMm variants are identical.
	/// </summary>
	internal static unsafe MmIterator* CastMqToMm(MqIterator* self)
	{
		return (MmIterator*)self;
	}

	internal static unsafe MmIterator* CastMqToMmAlt(MqIterator* self)
	{
		return (MmIterator*)self;
	}

	internal static unsafe MmIterator* CastMqToMmAlt2(MqIterator* self)
	{
		return (MmIterator*)self;
	}

	internal static unsafe MmIterator* CastMqToMmAlt3(MqIterator* self)
	{
		return (MmIterator*)self;
	}

	/// <summary>
	/// Offset-0 reinterpretation into MoAllocator; all four variants are identical.
	/// </summary>
	internal static unsafe MoAllocator* CastMqToMo(MqIterator* self)
	{
		return (MoAllocator*)self;
	}

	internal static unsafe MoAllocator* CastMqToMoAlt(MqIterator* self)
	{
		return (MoAllocator*)self;
	}

	internal static unsafe MoAllocator* CastMqToMoAlt2(MqIterator* self)
	{
		return (MoAllocator*)self;
	}

	internal static unsafe MoAllocator* CastMqToMoAlt3(MqIterator* self)
	{
		return (MoAllocator*)self;
	}

	/// <summary>
	/// ulong.MaxValue / 24 bound; tag is ignored.
	/// </summary>
	internal static unsafe ulong MoMaxSize(MoAllocator* self, NullAllocatorTag tag)
	{
		return 768614336404564650ul;
	}

	/// <summary>
	/// Frees with the same 24-byte element size that AllocateMoBlock uses.
	/// </summary>
	internal static unsafe void FreeMoBlock(MoAllocator* self, NativeRecord24Bytes04* _Ptr, ulong _Count)
	{
		FreeRawBlock(_Ptr, _Count, 24ul);
	}

	/// <summary>
	/// _Hint and tag are ignored; _Count and a 24-byte element size go to AllocateRawBlock.
	/// </summary>
	internal static unsafe NativeRecord24Bytes04* AllocateMoBlock(MoAllocator* self, ulong _Count, void* _Hint, NullAllocatorTag tag)
	{
		return (NativeRecord24Bytes04*)AllocateRawBlock(_Count, 24ul, true);
	}

	internal static unsafe NativeRecord24Bytes04* AllocateMoBlock(MoAllocator* self, ulong _Count)
	{
		return (NativeRecord24Bytes04*)AllocateRawBlock(_Count, 24ul, true);
	}

	internal static unsafe MoAllocator* ReturnMoIterator(MoAllocator* self, MoAllocator* _Right)
	{
		return self;
	}

	internal static unsafe MoAllocator* ReturnMoIteratorAlt(MoAllocator* self, MoAllocator* _Right)
	{
		return self;
	}

	internal static unsafe MoAllocator* ReturnMoIteratorAlt2(MoAllocator* self, MoAllocator* _Right)
	{
		return self;
	}

	internal static unsafe MoAllocator* InitializeMoAllocator(MoAllocator* self, MoAllocator* _Right)
	{
		return self;
	}

	internal static unsafe MoAllocator* InitializeMoAllocator(MoAllocator* self)
	{
		return self;
	}

	internal static unsafe NativeRecord24Bytes04* ReturnMoValue(MoAllocator* self, NativeRecord24Bytes04* _Val)
	{
		return _Val;
	}

	internal static unsafe NativeRecord24Bytes04* ReturnMoValueAlt(MoAllocator* self, NativeRecord24Bytes04* _Val)
	{
		return _Val;
	}

	internal static unsafe MoAllocator* ReturnMoAllocatorRef(MoAllocator* self, MoAllocator* result, NullAllocatorTag tag)
	{
		return result;
	}

	/// <summary>
	/// ulong.MaxValue / 24 bound, shared with MoMaxSize and NsMaxSize.
	/// </summary>
	internal static unsafe ulong MnMaxSize(LocalVectorAllocator* self)
	{
		return 768614336404564650ul;
	}

	/// <summary>
	/// hint is ignored; the allocation matches AllocateMoBlock.
	/// </summary>
	internal static unsafe NativeRecord24Bytes04* AllocateMnBlock(LocalVectorAllocator* self, ulong _Count, void* hint)
	{
		return (NativeRecord24Bytes04*)AllocateRawBlock(_Count, 24ul, true);
	}

	internal static unsafe NativeRecord24Bytes04* AllocateMnBlock(LocalVectorAllocator* self, ulong _Count)
	{
		return (NativeRecord24Bytes04*)AllocateRawBlock(_Count, 24ul, true);
	}

	/// <summary>
	/// The element size of 24 must match AllocateMnBlock.
	/// </summary>
	internal static unsafe void FreeMnBlock(LocalVectorAllocator* self, NativeRecord24Bytes04* _Ptr, ulong _Count)
	{
		FreeRawBlock(_Ptr, _Count, 24ul);
	}

	internal static unsafe LocalVectorAllocator* InitializeMnAllocator(LocalVectorAllocator* self, LocalVectorAllocator* other)
	{
		return self;
	}

	internal static unsafe LocalVectorAllocator* InitializeMnAllocator(LocalVectorAllocator* self)
	{
		return self;
	}

	internal static unsafe NativeRecord24Bytes04* ReturnMnValue(LocalVectorAllocator* self, NativeRecord24Bytes04* _Val)
	{
		return _Val;
	}

	internal static unsafe NativeRecord24Bytes04* ReturnMnValueAlt(LocalVectorAllocator* self, NativeRecord24Bytes04* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Offset-0 reinterpretation exposing the view's first word as the pointer to its first
	/// RemotePort pointer.
	/// </summary>
	internal static unsafe RemotePort** CastMlToRemotePorts(RemoteBlockView* self)
	{
		return (RemotePort**)self;
	}

	internal static unsafe RemotePort** CastMlToRemotePortsAlt(RemoteBlockView* self)
	{
		return (RemotePort**)self;
	}

	/// <summary>
	/// Plain offset-0 reinterpretation into the allocator views; RemoteBlockView,
	/// RemoteAllocatorBase and RemoteAllocator must share their leading layout.
	/// </summary>
	internal static unsafe RemoteAllocatorBase* CastMlToMg(RemoteBlockView* self)
	{
		return (RemoteAllocatorBase*)self;
	}

	internal static unsafe RemoteAllocatorBase* CastMlToMgAlt(RemoteBlockView* self)
	{
		return (RemoteAllocatorBase*)self;
	}

	internal static unsafe RemoteAllocator* CastMlToMi(RemoteBlockView* self)
	{
		return (RemoteAllocator*)self;
	}

	internal static unsafe RemoteAllocator* CastMlToMiAlt(RemoteBlockView* self)
	{
		return (RemoteAllocator*)self;
	}
}
