/*
 * Static unsafe helpers over tree containers held in raw memory, in three families: 48-byte
 * Record48Item36 nodes under Record16Item04, 248-byte Record248Item35 nodes under Record16Item03,
 * and 48-byte Record48Item34 nodes under Record16Item02. Each container object holds a node
 * pointer in its first 8 bytes. Slot accessors read that pointer and add 0, 8 or 16. Keyed calls
 * forward to other members, write their 8-byte result into caller storage passed as @as, and
 * return that same pointer. Node memory goes through iex and iey with a count and a node size, and
 * key order goes through the native call ofm.
 */
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Security;
using NativeLayouts;

internal partial class Module1
{
	/// <summary>
	/// Native key comparison taking a comparer and two ushort key pointers. The result is
	/// marshalled as U1, so the native side returns a single byte and any nonzero byte reads as
	/// true. With SetLastError the runtime captures the last OS error right after the call, so
	/// Marshal.GetLastWin32Error can read it before other native calls overwrite it. Cdecl means
	/// the caller pops the arguments.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	[DllImport("", EntryPoint = "", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static extern unsafe bool ofm(TreeKeyComparer* comparer, ushort* _Left, ushort* _Right);

	internal static unsafe void kfc(TreeHeader* t)
	{
	}

	internal static unsafe void kfd(TreeHeader* t, NodeAllocator* _Al)
	{
	}

	internal static unsafe void kfe(TreeHeader* t, NodeAllocator* _Al)
	{
	}

	/// <summary>
	/// Reads the node pointer from the first 8 bytes of t and passes it to iey with count 1 and
	/// element size 48, the same size the khm allocators give iex. The field itself is not written,
	/// so after this call it still holds the address that was passed on.
	/// </summary>
	internal static unsafe void kff(TreeHeader* t)
	{
		iey((void*)(*(long*)t), 1uL, 48uL);
	}

	/// <summary>
	/// Stores kfa's result into the first 8 bytes of t. This is the field that kff releases and
	/// that LeftLinkSlot, RightLinkSlot and RootLinkSlot dereference, so it decides which node
	/// those accessors reach.
	/// </summary>
	internal static unsafe void ResetHeaderLink(TreeHeader* t)
	{
		*(long*)t = (long)kfa((TreeHeader*)t);
	}

	/// <summary>
	/// Retypes the node's own address as a slot holding a node pointer. Dereferencing the result
	/// reads the first 8 bytes of the node as a Record48Item36 pointer. No offset is added.
	/// </summary>
	internal static unsafe Record48Item36** ToNodePointerPointer(Record48Item36* _Pnode)
	{
		return (Record48Item36**)_Pnode;
	}

	/// <summary>
	/// Returns the value block itself as the key pointer, so the key is read from offset 0 of _Val.
	/// Comparisons through LessThanKeys then start at the block's first ushort.
	/// </summary>
	internal static unsafe ushort* TreeValuePointer(Record16Item04* t, NativeBlock16A* _Val)
	{
		return (ushort*)_Val;
	}

	/// <summary>
	/// Takes the node pointer stored in the first 8 bytes of t and adds 8. For a stored pointer H,
	/// this returns H+8, RightLinkSlot returns H+16 and RootLinkSlot returns H itself. Each result
	/// is read as a slot holding a Record48Item36 pointer. A null stored pointer yields the small
	/// addresses 8, 16 or 0.
	/// </summary>
	internal static unsafe Record48Item36** LeftLinkSlot(Record16Item04* t)
	{
		return (Record48Item36**)(*(long*)t + 8L);
	}

	internal static unsafe Record48Item36** RightLinkSlot(Record16Item04* t)
	{
		return (Record48Item36**)(*(long*)t + 16L);
	}

	internal static unsafe Record48Item36** RootLinkSlot(Record16Item04* t)
	{
		return (Record48Item36**)(*(long*)t);
	}

	/// <summary>
	/// Passes the tree object's own address to ofm as the comparer, so the comparer state is read
	/// from the start of t. The result is true when ofm reports _Left ordered before _Right.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool LessThanKeys(Record16Item04* t, ushort* _Left, ushort* _Right)
	{
		return ofm((TreeKeyComparer*)t, _Left, _Right);
	}

	internal static unsafe void kfz(Record16Item04* t, NullTag tag)
	{
	}

	/// <summary>
	/// Hands one 48-byte node to iey with count 1. The NullTag overload above takes no node and
	/// does nothing.
	/// </summary>
	internal static unsafe void kfz(Record16Item04* t, Record48Item36* _Newnode)
	{
		iey((void*)_Newnode, 1uL, 48uL);
	}

	/// <summary>
	/// Lets lcv fill the caller's result storage and returns the same pointer so calls can be
	/// chained. The wi overload below differs only in the result type.
	/// </summary>
	internal static unsafe wh* kgb(Record16Item04* t, wh* @as, ushort* _Keyval)
	{
		lcv(t, @as, _Keyval);
		return @as;
	}

	internal static unsafe wi* kgb(Record16Item04* t, wi* @as, ushort* _Keyval)
	{
		lcv(t, @as, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item18* kgc(Record16Item04* t, Record8Item18* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)lcw((Record16Item04*)t, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item27* kgc(Record16Item04* t, Record8Item27* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)lcw((Record16Item04*)t, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item18* kgd(Record16Item04* t, Record8Item18* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)lcx((Record16Item04*)t, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item27* kgd(Record16Item04* t, Record8Item27* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)lcx((Record16Item04*)t, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item27* kgi(Record16Item04* t, Record8Item27* @as, Record8Item18 _Where, NativeBlock16A* _Val)
	{
		ldc(t, @as, _Where, _Val, default(NullTag));
		return @as;
	}

	internal static unsafe Record8Item27* qfc(Record16Item04* t, Record8Item27* @as, Record8Item18 _Where, NativeBlock16A* _Val)
	{
		ldd(t, @as, _Where, _Val, default(NullTag));
		return @as;
	}

	/// <summary>
	/// Writes nothing, so the caller's storage keeps whatever it already held. kgk and kgl follow
	/// the same pattern for their types.
	/// </summary>
	internal static unsafe wj.value_compare* kgj(Record16Item04* t, wj.value_compare* @as)
	{
		return @as;
	}

	internal static unsafe TreeKeyComparer* kgk(Record16Item04* t, TreeKeyComparer* @as)
	{
		return @as;
	}

	internal static unsafe TreeAllocator* kgl(Record16Item04* t, TreeAllocator* @as)
	{
		return @as;
	}

	/// <summary>
	/// 384307168202282325 × 48 = 18446744073709551600, which is 15 below ulong.MaxValue. So this
	/// many 48-byte nodes is the largest count whose total byte size fits in 64 bits.
	/// </summary>
	internal static unsafe ulong MaxSize(Record16Item04* t)
	{
		return 384307168202282325uL;
	}

	internal static unsafe NativeBlock8Part04* kgp(Record16Item04* t, NativeBlock8Part04* @as)
	{
		kgt(t, @as);
		return @as;
	}

	internal static unsafe NativeBlock8Part04* kgq(Record16Item04* t, NativeBlock8Part04* @as)
	{
		kgu(t, @as);
		return @as;
	}

	internal static unsafe Record8Item18* kgr(Record16Item04* t, Record8Item18* @as)
	{
		kgv(t, @as);
		return @as;
	}

	internal static unsafe Record8Item18* kgs(Record16Item04* t, Record8Item18* @as)
	{
		kgw(t, @as);
		return @as;
	}

	internal static unsafe Record8Item18* kgv(Record16Item04* t, Record8Item18* @as)
	{
		*(long*)@as = *(long*)t;
		return @as;
	}

	internal static unsafe Record8Item27* kgv(Record16Item04* t, Record8Item27* @as)
	{
		*(long*)@as = *(long*)t;
		return @as;
	}

	/// <summary>
	/// The identity check matters because kgg acts on t before ldg reads from _Right. Without it,
	/// assigning a tree to itself would hand ldg a source that kgg had already worked on. Returns t
	/// so assignments can be chained.
	/// </summary>
	internal static unsafe Record16Item04* CopyTreeAssign(Record16Item04* t, Record16Item04* _Right)
	{
		if (t != _Right)
		{
			kgg(t);
			ldg(t, (Record16Item04*)_Right, default(Record16Item04._Copy_tag));
		}
		return t;
	}

	/// <summary>
	/// Reinterprets both TreeBaseRef pointers as Record16Item04 and lets kga do the work. No offset
	/// is applied, so both views share the same start address.
	/// </summary>
	internal static unsafe void CopyTreeBase(TreeBaseRef* t, TreeBaseRef* _Right)
	{
		kga((Record16Item04*)t, (Record16Item04*)_Right);
	}

	/// <summary>
	/// Reinterprets and forwards to qfd, then returns t. The variants below do the same through kha
	/// with or without an allocator, CopyTreeAssign or ldo.
	/// </summary>
	internal static unsafe TreeBaseRef* CopyTreeBaseReturn(TreeBaseRef* t, TreeBaseRef* _Right)
	{
		qfd((Record16Item04*)t, (Record16Item04*)_Right);
		return t;
	}

	internal static unsafe TreeBaseRef* khe(TreeBaseRef* t, TreeBaseRef* _Right, TreeAllocator* _Al)
	{
		kha((Record16Item04*)t, (Record16Item04*)_Right, _Al);
		return t;
	}

	internal static unsafe TreeBaseRef* qfi(TreeBaseRef* t, TreeBaseRef* _Right)
	{
		kha((Record16Item04*)t, (Record16Item04*)_Right);
		return t;
	}

	internal static unsafe TreeBaseRef* qfg(TreeBaseRef* t, TreeBaseRef* _Right)
	{
		CopyTreeAssign((Record16Item04*)t, (Record16Item04*)_Right);
		return t;
	}

	internal static unsafe TreeBaseRef* qfh(TreeBaseRef* t, TreeBaseRef* _Right, TreeAllocator* _Al)
	{
		ldo((Record16Item04*)t, (Record16Item04*)_Right, _Al);
		return t;
	}

	/// <summary>
	/// Returns the same address retyped. No copy and no offset, so writes through the result land
	/// in t's own memory. qfj, qfk and qfl are identical.
	/// </summary>
	internal static unsafe TreeSentinel* khg(TreeSentinelBase* t)
	{
		return (TreeSentinel*)t;
	}

	internal static unsafe TreeSentinel* qfj(TreeSentinelBase* t)
	{
		return (TreeSentinel*)t;
	}

	internal static unsafe TreeSentinel* qfk(TreeSentinelBase* t)
	{
		return (TreeSentinel*)t;
	}

	internal static unsafe TreeSentinel* qfl(TreeSentinelBase* t)
	{
		return (TreeSentinel*)t;
	}

	/// <summary>
	/// Retypes the sentinel base as the comparer that ofm receives. qfm, qfn and qfo are identical.
	/// </summary>
	internal static unsafe TreeKeyComparer* khh(TreeSentinelBase* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe TreeKeyComparer* qfm(TreeSentinelBase* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe TreeKeyComparer* qfn(TreeSentinelBase* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe TreeKeyComparer* qfo(TreeSentinelBase* t)
	{
		return (TreeKeyComparer*)t;
	}

	/// <summary>
	/// Plain retyping of the same address. The next three members are identical.
	/// </summary>
	internal static unsafe Record16Item54* khi(TreeSentinel* t)
	{
		return (Record16Item54*)t;
	}

	internal static unsafe Record16Item54* qfp(TreeSentinel* t)
	{
		return (Record16Item54*)t;
	}

	internal static unsafe Record16Item54* qfq(TreeSentinel* t)
	{
		return (Record16Item54*)t;
	}

	internal static unsafe Record16Item54* qfr(TreeSentinel* t)
	{
		return (Record16Item54*)t;
	}

	/// <summary>
	/// Views the same memory as the node allocator. No allocator state is separate from t.
	/// </summary>
	internal static unsafe NodeAllocator* khj(TreeSentinel* t)
	{
		return (NodeAllocator*)t;
	}

	internal static unsafe NodeAllocator* qfs(TreeSentinel* t)
	{
		return (NodeAllocator*)t;
	}

	internal static unsafe NodeAllocator* qft(TreeSentinel* t)
	{
		return (NodeAllocator*)t;
	}

	internal static unsafe NodeAllocator* qfu(TreeSentinel* t)
	{
		return (NodeAllocator*)t;
	}

	/// <summary>
	/// Same limit as MaxSize, since this allocator also hands out 48-byte nodes. The tag argument
	/// does not affect the result.
	/// </summary>
	internal static unsafe ulong MaxAllocatorSize(NodeAllocator* t, NullTag tag)
	{
		return 384307168202282325uL;
	}

	/// <summary>
	/// Passes _Count and element size 48 to iey. This is the same element size khm gives iex.
	/// </summary>
	internal static unsafe void khl(NodeAllocator* t, Record48Item36* _Ptr, ulong _Count)
	{
		iey((void*)_Ptr, _Count, 48uL);
	}

	/// <summary>
	/// The hint and tag are ignored, so the result depends only on _Count. iex receives _Count,
	/// element size 48 and the flag true.
	/// </summary>
	internal static unsafe Record48Item36* khm(NodeAllocator* t, ulong _Count, void* _Hint, NullTag __unnamed002)
	{
		return (Record48Item36*)iex(_Count, 48uL, true);
	}

	internal static unsafe Record48Item36* khm(NodeAllocator* t, ulong _Count)
	{
		return (Record48Item36*)iex(_Count, 48uL, true);
	}

	/// <summary>
	/// Returns t without reading _Right, so assigning one allocator to another moves no state. The
	/// next four members behave the same way.
	/// </summary>
	internal static unsafe NodeAllocator* AssignAllocator(NodeAllocator* t, NodeAllocator* _Right)
	{
		return t;
	}

	internal static unsafe NodeAllocator* qfv(NodeAllocator* t, NodeAllocator* _Right)
	{
		return t;
	}

	internal static unsafe NodeAllocator* qfw(NodeAllocator* t, NodeAllocator* _Right)
	{
		return t;
	}

	[SpecialName]
	internal static unsafe NodeAllocator* kho(NodeAllocator* t, NodeAllocator* _Right)
	{
		return t;
	}

	internal static unsafe NodeAllocator* kho(NodeAllocator* t)
	{
		return t;
	}

	/// <summary>
	/// Returns _Val unchanged: the node's address is already the pointer the caller wants. qfx is
	/// identical.
	/// </summary>
	internal static unsafe Record48Item36* khp(NodeAllocator* t, Record48Item36* _Val)
	{
		return _Val;
	}

	internal static unsafe Record48Item36* qfx(NodeAllocator* t, Record48Item36* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Returns the caller's storage untouched. The tag plays no part.
	/// </summary>
	internal static unsafe NodeAllocator* khq(NodeAllocator* t, NodeAllocator* @as, NullTag tag)
	{
		return @as;
	}

	/// <summary>
	/// The same 48-byte limit as MaxSize, exposed on the base allocator type.
	/// </summary>
	internal static unsafe ulong MaxSetSize(NodeAllocatorBase* t)
	{
		return 384307168202282325uL;
	}

	/// <summary>
	/// The second pointer argument is ignored, so both overloads ask iex for _Count 48-byte
	/// elements with the flag true.
	/// </summary>
	internal static unsafe Record48Item36* khs(NodeAllocatorBase* t, ulong _Count, void* __unnamed001)
	{
		return (Record48Item36*)iex(_Count, 48uL, true);
	}

	internal static unsafe Record48Item36* khs(NodeAllocatorBase* t, ulong _Count)
	{
		return (Record48Item36*)iex(_Count, 48uL, true);
	}

	/// <summary>
	/// Passes the block back to iey with the same 48-byte size khs uses.
	/// </summary>
	internal static unsafe void kht(NodeAllocatorBase* t, Record48Item36* _Ptr, ulong _Count)
	{
		iey((void*)_Ptr, _Count, 48uL);
	}

	/// <summary>
	/// Returns t and ignores _Right. Neither overload touches memory.
	/// </summary>
	[SpecialName]
	internal static unsafe NodeAllocatorBase* khu(NodeAllocatorBase* t, NodeAllocatorBase* _Right)
	{
		return t;
	}

	internal static unsafe NodeAllocatorBase* khu(NodeAllocatorBase* t)
	{
		return t;
	}

	internal static unsafe Record48Item36* khv(NodeAllocatorBase* t, Record48Item36* _Val)
	{
		return _Val;
	}

	internal static unsafe Record48Item36* qfy(NodeAllocatorBase* t, Record48Item36* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Identical to ToNodePointerPointer: the node's first 8 bytes are read as a node pointer.
	/// </summary>
	internal static unsafe Record48Item36** ToNodeSlot(Record48Item36* _Pnode)
	{
		return (Record48Item36**)_Pnode;
	}

	/// <summary>
	/// Starts the 248-byte family. Retypes the object so its first 8 bytes read as a
	/// Record248Item35 pointer. qgb is identical.
	/// </summary>
	internal static unsafe Record248Item35** ToSetRootSlot(TreeIterableBase* t)
	{
		return (Record248Item35**)t;
	}

	internal static unsafe Record248Item35** qgb(TreeIterableBase* t)
	{
		return (Record248Item35**)t;
	}

	/// <summary>
	/// The next six members only retype t as the base, allocator or comparer view of the same
	/// memory.
	/// </summary>
	internal static unsafe Record16Item53* kjh(TreeIterableBase* t)
	{
		return (Record16Item53*)t;
	}

	internal static unsafe Record16Item53* qgc(TreeIterableBase* t)
	{
		return (Record16Item53*)t;
	}

	internal static unsafe NodeAllocatorRebind* kji(TreeIterableBase* t)
	{
		return (NodeAllocatorRebind*)t;
	}

	internal static unsafe NodeAllocatorRebind* qgd(TreeIterableBase* t)
	{
		return (NodeAllocatorRebind*)t;
	}

	internal static unsafe TreeKeyComparer* kjj(TreeIterableBase* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe TreeKeyComparer* qge(TreeIterableBase* t)
	{
		return (TreeKeyComparer*)t;
	}

	/// <summary>
	/// Passes one node to iey with element size 248, matching the size klz and kmf give iex. kjm
	/// below is identical.
	/// </summary>
	internal static unsafe void FreeSetNode(TreeIterableBase* t, Record248Item35* _Pnode)
	{
		iey((void*)_Pnode, 1uL, 248uL);
	}

	internal static unsafe void kjm(TreeIterableBase* t, Record248Item35* _Pnode)
	{
		iey((void*)_Pnode, 1uL, 248uL);
	}

	internal static unsafe void kjo(TreeIterableBase* t, TreeIterableBase* _Right)
	{
	}

	internal static unsafe void kjp(TreeIterableBase* t)
	{
	}

	internal static unsafe void kjq(TreeIterableBase* t, NodeAllocatorRebind* _Al)
	{
	}

	internal static unsafe void kjr(TreeIterableBase* t, NodeAllocatorRebind* _Al)
	{
	}

	/// <summary>
	/// Reads the node pointer from the first 8 bytes of t and passes it to iey as one 248-byte
	/// element. The field is not cleared.
	/// </summary>
	internal static unsafe void ReleaseSetTree(TreeIterableBase* t)
	{
		iey((void*)(*(long*)t), 1uL, 248uL);
	}

	/// <summary>
	/// Stores kjn's result into the first 8 bytes of t, the field that ReleaseSetTree and the set
	/// slot accessors read.
	/// </summary>
	internal static unsafe void ResetSetHeader(TreeIterableBase* t)
	{
		*(long*)t = (long)kjn((TreeIterableBase*)t);
	}

	/// <summary>
	/// Retypes a 248-byte node's address so its first 8 bytes read as a node pointer.
	/// </summary>
	internal static unsafe Record248Item35** kjz(Record248Item35* _Pnode)
	{
		return (Record248Item35**)_Pnode;
	}

	/// <summary>
	/// The key is taken from offset 0 of the value block, the same convention as TreeValuePointer.
	/// </summary>
	internal static unsafe ushort* SetValuePointer(Record16Item03* t, NativeBlock216A* _Val)
	{
		return (ushort*)_Val;
	}

	/// <summary>
	/// Stored pointer H gives slot H+8. SetRightSlot gives H+16 and SetRootSlot gives H, the same
	/// offsets as the 48-byte family even though the nodes are 248 bytes.
	/// </summary>
	internal static unsafe Record248Item35** SetLeftSlot(Record16Item03* t)
	{
		return (Record248Item35**)(*(long*)t + 8L);
	}

	internal static unsafe Record248Item35** SetRightSlot(Record16Item03* t)
	{
		return (Record248Item35**)(*(long*)t + 16L);
	}

	internal static unsafe Record248Item35** SetRootSlot(Record16Item03* t)
	{
		return (Record248Item35**)(*(long*)t);
	}

	/// <summary>
	/// Uses the same ofm as the 48-byte family, so both families order ushort keys through one
	/// native comparison, with t passed as the comparer.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool SetKeyLessThan(Record16Item03* t, ushort* _Left, ushort* _Right)
	{
		return ofm((TreeKeyComparer*)t, _Left, _Right);
	}

	internal static unsafe void kkm(Record16Item03* t, NullTag tag)
	{
	}

	internal static unsafe wq* kko(Record16Item03* t, wq* @as, ushort* _Keyval)
	{
		lem(t, @as, _Keyval);
		return @as;
	}

	internal static unsafe wr* kko(Record16Item03* t, wr* @as, ushort* _Keyval)
	{
		lem(t, @as, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item17* kkp(Record16Item03* t, Record8Item17* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)len((Record16Item03*)t, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item26* kkp(Record16Item03* t, Record8Item26* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)len((Record16Item03*)t, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item17* kkq(Record16Item03* t, Record8Item17* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)leo((Record16Item03*)t, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item26* kkq(Record16Item03* t, Record8Item26* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)leo((Record16Item03*)t, _Keyval);
		return @as;
	}

	/// <summary>
	/// Forwards the hint position and value to leu with a default NullTag. qgf is the same through
	/// lev.
	/// </summary>
	internal static unsafe Record8Item26* InsertSetNodeHint(Record16Item03* t, Record8Item26* @as, Record8Item17 _Where, NativeBlock216A* _Val)
	{
		leu(t, @as, _Where, _Val, default(NullTag));
		return @as;
	}

	internal static unsafe Record8Item26* qgf(Record16Item03* t, Record8Item26* @as, Record8Item17 _Where, NativeBlock216A* _Val)
	{
		lev(t, @as, _Where, _Val, default(NullTag));
		return @as;
	}

	/// <summary>
	/// Writes nothing. kkx and kky also return the caller's storage as they received it.
	/// </summary>
	internal static unsafe ws.value_compare* SetValueCompare(Record16Item03* t, ws.value_compare* @as)
	{
		return @as;
	}

	internal static unsafe TreeKeyComparer* kkx(Record16Item03* t, TreeKeyComparer* @as)
	{
		return @as;
	}

	internal static unsafe SetTreeAllocator* kky(Record16Item03* t, SetTreeAllocator* @as)
	{
		return @as;
	}

	/// <summary>
	/// 74382032555280450 × 248 = 18446744073709551600, again 15 below ulong.MaxValue. So this is
	/// the largest count of 248-byte nodes whose byte size fits in 64 bits.
	/// </summary>
	internal static unsafe ulong MaxSetTreeSize(Record16Item03* t)
	{
		return 74382032555280450uL;
	}

	internal static unsafe NativeBlock8Part03* klc(Record16Item03* t, NativeBlock8Part03* @as)
	{
		klg(t, @as);
		return @as;
	}

	internal static unsafe NativeBlock8Part03* kld(Record16Item03* t, NativeBlock8Part03* @as)
	{
		klh(t, @as);
		return @as;
	}

	internal static unsafe Record8Item17* SetTreeIteratorAt(Record16Item03* t, Record8Item17* @as)
	{
		kli(t, @as);
		return @as;
	}

	internal static unsafe Record8Item17* klf(Record16Item03* t, Record8Item17* @as)
	{
		klj(t, @as);
		return @as;
	}

	internal static unsafe Record8Item17* kli(Record16Item03* t, Record8Item17* @as)
	{
		*(long*)@as = *(long*)t;
		return @as;
	}

	internal static unsafe Record8Item26* kli(Record16Item03* t, Record8Item26* @as)
	{
		*(long*)@as = *(long*)t;
		return @as;
	}

	/// <summary>
	/// The self-check keeps kkt from acting on the tree that ley is about to copy from. Returns t
	/// for chaining.
	/// </summary>
	internal static unsafe Record16Item03* CopySetTreeAssign(Record16Item03* t, Record16Item03* _Right)
	{
		if (t != _Right)
		{
			kkt(t);
			ley(t, (Record16Item03*)_Right, default(Record16Item03._Copy_tag));
		}
		return t;
	}

	/// <summary>
	/// Reinterprets the SetTreeRef pointers and forwards. The wrappers below return t after calling
	/// qgg, kln, CopySetTreeAssign or lfg.
	/// </summary>
	internal static unsafe void CopySetTreeBase(SetTreeRef* t, SetTreeRef* _Right)
	{
		kkn((Record16Item03*)t, (Record16Item03*)_Right);
	}

	internal static unsafe SetTreeRef* klq(SetTreeRef* t, SetTreeRef* _Right)
	{
		qgg((Record16Item03*)t, (Record16Item03*)_Right);
		return t;
	}

	internal static unsafe SetTreeRef* klr(SetTreeRef* t, SetTreeRef* _Right, SetTreeAllocator* _Al)
	{
		kln((Record16Item03*)t, (Record16Item03*)_Right, _Al);
		return t;
	}

	internal static unsafe SetTreeRef* qgl(SetTreeRef* t, SetTreeRef* _Right)
	{
		kln((Record16Item03*)t, (Record16Item03*)_Right);
		return t;
	}

	internal static unsafe SetTreeRef* qgj(SetTreeRef* t, SetTreeRef* _Right)
	{
		CopySetTreeAssign((Record16Item03*)t, (Record16Item03*)_Right);
		return t;
	}

	internal static unsafe SetTreeRef* qgk(SetTreeRef* t, SetTreeRef* _Right, SetTreeAllocator* _Al)
	{
		lfg((Record16Item03*)t, (Record16Item03*)_Right, _Al);
		return t;
	}

	/// <summary>
	/// Plain retyping. The next fifteen members return t's address as the rebind, comparer, base or
	/// allocator view with no offset.
	/// </summary>
	internal static unsafe SetTreeHeaderRebind* klt(SetTreeHeaderBase* t)
	{
		return (SetTreeHeaderRebind*)t;
	}

	internal static unsafe SetTreeHeaderRebind* qgm(SetTreeHeaderBase* t)
	{
		return (SetTreeHeaderRebind*)t;
	}

	internal static unsafe SetTreeHeaderRebind* qgn(SetTreeHeaderBase* t)
	{
		return (SetTreeHeaderRebind*)t;
	}

	internal static unsafe SetTreeHeaderRebind* qgo(SetTreeHeaderBase* t)
	{
		return (SetTreeHeaderRebind*)t;
	}

	internal static unsafe TreeKeyComparer* klu(SetTreeHeaderBase* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe TreeKeyComparer* qgp(SetTreeHeaderBase* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe TreeKeyComparer* qgq(SetTreeHeaderBase* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe TreeKeyComparer* qgr(SetTreeHeaderBase* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe Record16Item53* klv(SetTreeHeaderRebind* t)
	{
		return (Record16Item53*)t;
	}

	internal static unsafe Record16Item53* qgs(SetTreeHeaderRebind* t)
	{
		return (Record16Item53*)t;
	}

	internal static unsafe Record16Item53* qgt(SetTreeHeaderRebind* t)
	{
		return (Record16Item53*)t;
	}

	internal static unsafe Record16Item53* qgu(SetTreeHeaderRebind* t)
	{
		return (Record16Item53*)t;
	}

	internal static unsafe NodeAllocatorRebind* klw(SetTreeHeaderRebind* t)
	{
		return (NodeAllocatorRebind*)t;
	}

	internal static unsafe NodeAllocatorRebind* qgv(SetTreeHeaderRebind* t)
	{
		return (NodeAllocatorRebind*)t;
	}

	internal static unsafe NodeAllocatorRebind* qgw(SetTreeHeaderRebind* t)
	{
		return (NodeAllocatorRebind*)t;
	}

	internal static unsafe NodeAllocatorRebind* qgx(SetTreeHeaderRebind* t)
	{
		return (NodeAllocatorRebind*)t;
	}

	/// <summary>
	/// Same 248-byte limit as MaxSetTreeSize. The tag is ignored.
	/// </summary>
	internal static unsafe ulong MaxSetAllocatorSize(NodeAllocatorRebind* t, NullTag tag)
	{
		return 74382032555280450uL;
	}

	/// <summary>
	/// Passes _Count and element size 248 to iey, pairing with klz.
	/// </summary>
	internal static unsafe void kly(NodeAllocatorRebind* t, Record248Item35* _Ptr, ulong _Count)
	{
		iey((void*)_Ptr, _Count, 248uL);
	}

	/// <summary>
	/// Both overloads ignore everything but _Count and ask iex for that many 248-byte elements with
	/// the flag true.
	/// </summary>
	internal static unsafe Record248Item35* klz(NodeAllocatorRebind* t, ulong _Count, void* _Hint, NullTag __unnamed002)
	{
		return (Record248Item35*)iex(_Count, 248uL, true);
	}

	internal static unsafe Record248Item35* klz(NodeAllocatorRebind* t, ulong _Count)
	{
		return (Record248Item35*)iex(_Count, 248uL, true);
	}

	/// <summary>
	/// Allocator assignment and conversion: these return t or _Val as received and move no state.
	/// </summary>
	internal static unsafe NodeAllocatorRebind* kma(NodeAllocatorRebind* t, NodeAllocatorRebind* _Right)
	{
		return t;
	}

	internal static unsafe NodeAllocatorRebind* qgy(NodeAllocatorRebind* t, NodeAllocatorRebind* _Right)
	{
		return t;
	}

	internal static unsafe NodeAllocatorRebind* qgz(NodeAllocatorRebind* t, NodeAllocatorRebind* _Right)
	{
		return t;
	}

	[SpecialName]
	internal static unsafe NodeAllocatorRebind* kmb(NodeAllocatorRebind* t, NodeAllocatorRebind* _Right)
	{
		return t;
	}

	internal static unsafe NodeAllocatorRebind* kmb(NodeAllocatorRebind* t)
	{
		return t;
	}

	internal static unsafe Record248Item35* kmc(NodeAllocatorRebind* t, Record248Item35* _Val)
	{
		return _Val;
	}

	internal static unsafe Record248Item35* qha(NodeAllocatorRebind* t, Record248Item35* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Returns the caller's storage untouched.
	/// </summary>
	internal static unsafe NodeAllocatorRebind* kmd(NodeAllocatorRebind* t, NodeAllocatorRebind* @as, NullTag tag)
	{
		return @as;
	}

	/// <summary>
	/// The same 248-byte limit, exposed on the storage allocator type.
	/// </summary>
	internal static unsafe ulong kme(NodeAllocatorStorage* t)
	{
		return 74382032555280450uL;
	}

	/// <summary>
	/// The extra pointer is ignored. Both overloads request _Count 248-byte elements.
	/// </summary>
	internal static unsafe Record248Item35* kmf(NodeAllocatorStorage* t, ulong _Count, void* __unnamed001)
	{
		return (Record248Item35*)iex(_Count, 248uL, true);
	}

	internal static unsafe Record248Item35* kmf(NodeAllocatorStorage* t, ulong _Count)
	{
		return (Record248Item35*)iex(_Count, 248uL, true);
	}

	/// <summary>
	/// Releases through iey with the same 248-byte size kmf uses.
	/// </summary>
	internal static unsafe void kmg(NodeAllocatorStorage* t, Record248Item35* _Ptr, ulong _Count)
	{
		iey((void*)_Ptr, _Count, 248uL);
	}

	[SpecialName]
	internal static unsafe NodeAllocatorStorage* kmh(NodeAllocatorStorage* t, NodeAllocatorStorage* _Right)
	{
		return t;
	}

	internal static unsafe NodeAllocatorStorage* kmh(NodeAllocatorStorage* t)
	{
		return t;
	}

	internal static unsafe Record248Item35* kmi(NodeAllocatorStorage* t, Record248Item35* _Val)
	{
		return _Val;
	}

	internal static unsafe Record248Item35* qhb(NodeAllocatorStorage* t, Record248Item35* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Retypes a 248-byte node so its first 8 bytes read as a node pointer.
	/// </summary>
	internal static unsafe Record248Item35** ToMapNodeSlot(Record248Item35* _Pnode)
	{
		return (Record248Item35**)_Pnode;
	}

	/// <summary>
	/// Starts the third family, built on 48-byte Record48Item34 nodes. Retypes the header so its
	/// first 8 bytes read as a node pointer.
	/// </summary>
	internal static unsafe Record48Item34** ToMapRootSlot(MapTreeHeader* t)
	{
		return (Record48Item34**)t;
	}

	internal static unsafe Record48Item34** qhd(MapTreeHeader* t)
	{
		return (Record48Item34**)t;
	}

	/// <summary>
	/// The next six members only retype the header as its base, allocator or comparer view.
	/// </summary>
	internal static unsafe Record16Item52* kmu(MapTreeHeader* t)
	{
		return (Record16Item52*)t;
	}

	internal static unsafe Record16Item52* qhe(MapTreeHeader* t)
	{
		return (Record16Item52*)t;
	}

	internal static unsafe MapNodeAllocator* kmv(MapTreeHeader* t)
	{
		return (MapNodeAllocator*)t;
	}

	internal static unsafe MapNodeAllocator* qhf(MapTreeHeader* t)
	{
		return (MapNodeAllocator*)t;
	}

	internal static unsafe TreeKeyComparer* kmw(MapTreeHeader* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe TreeKeyComparer* qhg(MapTreeHeader* t)
	{
		return (TreeKeyComparer*)t;
	}

	/// <summary>
	/// Passes one 48-byte node to iey. kmz below is identical.
	/// </summary>
	internal static unsafe void FreeMapNode(MapTreeHeader* t, Record48Item34* _Pnode)
	{
		iey((void*)_Pnode, 1uL, 48uL);
	}

	internal static unsafe void kmz(MapTreeHeader* t, Record48Item34* _Pnode)
	{
		iey((void*)_Pnode, 1uL, 48uL);
	}

	internal static unsafe void knb(MapTreeHeader* t, MapTreeHeader* _Right)
	{
	}

	internal static unsafe void knc(MapTreeHeader* t)
	{
	}

	internal static unsafe void knd(MapTreeHeader* t, MapNodeAllocator* _Al)
	{
	}

	internal static unsafe void kne(MapTreeHeader* t, MapNodeAllocator* _Al)
	{
	}

	/// <summary>
	/// Reads the node pointer from the header's first 8 bytes and passes it to iey as one 48-byte
	/// element. The field keeps its value.
	/// </summary>
	internal static unsafe void ReleaseMapTree(MapTreeHeader* t)
	{
		iey((void*)(*(long*)t), 1uL, 48uL);
	}

	/// <summary>
	/// Stores kna's result into the header's first 8 bytes, the field ReleaseMapTree and the knt,
	/// knu and knw accessors read.
	/// </summary>
	internal static unsafe void ResetMapHeader(MapTreeHeader* t)
	{
		*(long*)t = (long)kna((MapTreeHeader*)t);
	}

	internal static unsafe Record48Item34** knm(Record48Item34* _Pnode)
	{
		return (Record48Item34**)_Pnode;
	}

	/// <summary>
	/// The key is read from offset 0 of the map value.
	/// </summary>
	internal static unsafe ushort* knq(Record16Item02* t, MapTreeValue* _Val)
	{
		return (ushort*)_Val;
	}

	/// <summary>
	/// Stored pointer H gives slot H+8. knu gives H+16 and knw gives H.
	/// </summary>
	internal static unsafe Record48Item34** knt(Record16Item02* t)
	{
		return (Record48Item34**)(*(long*)t + 8L);
	}

	internal static unsafe Record48Item34** knu(Record16Item02* t)
	{
		return (Record48Item34**)(*(long*)t + 16L);
	}

	internal static unsafe Record48Item34** knw(Record16Item02* t)
	{
		return (Record48Item34**)(*(long*)t);
	}

	/// <summary>
	/// Same ofm comparison as the other two families, with t passed as the comparer.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static unsafe bool knx(Record16Item02* t, ushort* _Left, ushort* _Right)
	{
		return ofm((TreeKeyComparer*)t, _Left, _Right);
	}

	internal static unsafe void knz(Record16Item02* t, NullTag tag)
	{
	}

	/// <summary>
	/// Hands one 48-byte node to iey. The tag overload does nothing.
	/// </summary>
	internal static unsafe void knz(Record16Item02* t, Record48Item34* _Newnode)
	{
		iey((void*)_Newnode, 1uL, 48uL);
	}

	internal static unsafe wy* kob(Record16Item02* t, wy* @as, ushort* _Keyval)
	{
		lfx(t, @as, _Keyval);
		return @as;
	}

	internal static unsafe wz* kob(Record16Item02* t, wz* @as, ushort* _Keyval)
	{
		lfx(t, @as, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item16* koc(Record16Item02* t, Record8Item16* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)lfy((Record16Item02*)t, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item25* koc(Record16Item02* t, Record8Item25* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)lfy((Record16Item02*)t, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item16* kod(Record16Item02* t, Record8Item16* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)lfz((Record16Item02*)t, _Keyval);
		return @as;
	}

	internal static unsafe Record8Item25* kod(Record16Item02* t, Record8Item25* @as, ushort* _Keyval)
	{
		*(long*)@as = (long)lfz((Record16Item02*)t, _Keyval);
		return @as;
	}

	/// <summary>
	/// Forwards the hint and value to lge with a default NullTag. qhh uses lgf.
	/// </summary>
	internal static unsafe Record8Item25* InsertMapNodeHint(Record16Item02* t, Record8Item25* @as, Record8Item16 _Where, MapTreeValue* _Val)
	{
		lge(t, @as, _Where, _Val, default(NullTag));
		return @as;
	}

	internal static unsafe Record8Item25* qhh(Record16Item02* t, Record8Item25* @as, Record8Item16 _Where, MapTreeValue* _Val)
	{
		lgf(t, @as, _Where, _Val, default(NullTag));
		return @as;
	}

	internal static unsafe xa.value_compare* MapValueCompare(Record16Item02* t, xa.value_compare* @as)
	{
		return @as;
	}

	internal static unsafe TreeKeyComparer* kok(Record16Item02* t, TreeKeyComparer* @as)
	{
		return @as;
	}

	internal static unsafe MapTreeAllocator* kol(Record16Item02* t, MapTreeAllocator* @as)
	{
		return @as;
	}

	/// <summary>
	/// Same 48-byte limit as MaxSize: 384307168202282325 × 48 fits in a ulong with 15 to spare.
	/// </summary>
	internal static unsafe ulong MaxMapTreeSize(Record16Item02* t)
	{
		return 384307168202282325uL;
	}

	internal static unsafe NativeBlock8Part02* kop(Record16Item02* t, NativeBlock8Part02* @as)
	{
		kot(t, @as);
		return @as;
	}

	internal static unsafe NativeBlock8Part02* koq(Record16Item02* t, NativeBlock8Part02* @as)
	{
		kou(t, @as);
		return @as;
	}

	internal static unsafe Record8Item16* kor(Record16Item02* t, Record8Item16* @as)
	{
		kov(t, @as);
		return @as;
	}

	internal static unsafe Record8Item16* kos(Record16Item02* t, Record8Item16* @as)
	{
		kow(t, @as);
		return @as;
	}

	internal static unsafe Record8Item16* kov(Record16Item02* t, Record8Item16* @as)
	{
		*(long*)@as = *(long*)t;
		return @as;
	}

	internal static unsafe Record8Item25* kov(Record16Item02* t, Record8Item25* @as)
	{
		*(long*)@as = *(long*)t;
		return @as;
	}

	/// <summary>
	/// The self-check keeps kog from acting on the source that lgi copies. Returns t.
	/// </summary>
	internal static unsafe Record16Item02* CopyMapTreeAssign(Record16Item02* t, Record16Item02* _Right)
	{
		if (t != _Right)
		{
			kog(t);
			lgi(t, _Right, default(Record16Item02._Copy_tag));
		}
		return t;
	}

	/// <summary>
	/// Reinterprets and forwards to koa. The following wrappers call qhi, kpa, CopyMapTreeAssign or
	/// lgq and return t.
	/// </summary>
	internal static unsafe void CopyMapTreeBase(MapTreeRef* t, MapTreeRef* _Right)
	{
		koa((Record16Item02*)t, (Record16Item02*)_Right);
	}

	internal static unsafe MapTreeRef* kpd(MapTreeRef* t, MapTreeRef* _Right)
	{
		qhi((Record16Item02*)t, (Record16Item02*)_Right);
		return t;
	}

	internal static unsafe MapTreeRef* kpe(MapTreeRef* t, MapTreeRef* _Right, MapTreeAllocator* _Al)
	{
		kpa((Record16Item02*)t, (Record16Item02*)_Right, _Al);
		return t;
	}

	internal static unsafe MapTreeRef* qhn(MapTreeRef* t, MapTreeRef* _Right)
	{
		kpa((Record16Item02*)t, (Record16Item02*)_Right);
		return t;
	}

	internal static unsafe MapTreeRef* qhl(MapTreeRef* t, MapTreeRef* _Right)
	{
		CopyMapTreeAssign((Record16Item02*)t, (Record16Item02*)_Right);
		return t;
	}

	internal static unsafe MapTreeRef* qhm(MapTreeRef* t, MapTreeRef* _Right, MapTreeAllocator* _Al)
	{
		lgq((Record16Item02*)t, (Record16Item02*)_Right, _Al);
		return t;
	}

	/// <summary>
	/// Plain retyping. The next fifteen members expose the same address as base, comparer, node or
	/// allocator views.
	/// </summary>
	internal static unsafe MapTreeHeaderBase* ToMapHeaderBase(MapTreeHeaderRebind* t)
	{
		return (MapTreeHeaderBase*)t;
	}

	internal static unsafe MapTreeHeaderBase* qho(MapTreeHeaderRebind* t)
	{
		return (MapTreeHeaderBase*)t;
	}

	internal static unsafe MapTreeHeaderBase* qhp(MapTreeHeaderRebind* t)
	{
		return (MapTreeHeaderBase*)t;
	}

	internal static unsafe MapTreeHeaderBase* qhq(MapTreeHeaderRebind* t)
	{
		return (MapTreeHeaderBase*)t;
	}

	internal static unsafe TreeKeyComparer* kph(MapTreeHeaderRebind* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe TreeKeyComparer* qhr(MapTreeHeaderRebind* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe TreeKeyComparer* qhs(MapTreeHeaderRebind* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe TreeKeyComparer* qht(MapTreeHeaderRebind* t)
	{
		return (TreeKeyComparer*)t;
	}

	internal static unsafe Record16Item52* MapNodeBaseAt(MapTreeHeaderBase* t)
	{
		return (Record16Item52*)t;
	}

	internal static unsafe Record16Item52* qhu(MapTreeHeaderBase* t)
	{
		return (Record16Item52*)t;
	}

	internal static unsafe Record16Item52* qhv(MapTreeHeaderBase* t)
	{
		return (Record16Item52*)t;
	}

	internal static unsafe Record16Item52* qhw(MapTreeHeaderBase* t)
	{
		return (Record16Item52*)t;
	}

	internal static unsafe MapNodeAllocator* kpj(MapTreeHeaderBase* t)
	{
		return (MapNodeAllocator*)t;
	}

	internal static unsafe MapNodeAllocator* qhx(MapTreeHeaderBase* t)
	{
		return (MapNodeAllocator*)t;
	}

	internal static unsafe MapNodeAllocator* qhy(MapTreeHeaderBase* t)
	{
		return (MapNodeAllocator*)t;
	}

	internal static unsafe MapNodeAllocator* qhz(MapTreeHeaderBase* t)
	{
		return (MapNodeAllocator*)t;
	}

	/// <summary>
	/// The 48-byte limit for the map allocator. The tag is ignored.
	/// </summary>
	internal static unsafe ulong MaxMapAllocatorSize(MapNodeAllocator* t, NullTag tag)
	{
		return 384307168202282325uL;
	}

	/// <summary>
	/// Passes _Count and element size 48 to iey, pairing with kpm.
	/// </summary>
	internal static unsafe void kpl(MapNodeAllocator* t, Record48Item34* _Ptr, ulong _Count)
	{
		iey((void*)_Ptr, _Count, 48uL);
	}

	/// <summary>
	/// The hint and tag are ignored. Both overloads request _Count 48-byte elements from iex with
	/// the flag true.
	/// </summary>
	internal static unsafe Record48Item34* kpm(MapNodeAllocator* t, ulong _Count, void* _Hint, NullTag __unnamed002)
	{
		return (Record48Item34*)iex(_Count, 48uL, true);
	}

	internal static unsafe Record48Item34* kpm(MapNodeAllocator* t, ulong _Count)
	{
		return (Record48Item34*)iex(_Count, 48uL, true);
	}

	/// <summary>
	/// Returns t or _Val as received and moves no state.
	/// </summary>
	internal static unsafe MapNodeAllocator* kpn(MapNodeAllocator* t, MapNodeAllocator* _Right)
	{
		return t;
	}

	internal static unsafe MapNodeAllocator* qia(MapNodeAllocator* t, MapNodeAllocator* _Right)
	{
		return t;
	}

	internal static unsafe MapNodeAllocator* qib(MapNodeAllocator* t, MapNodeAllocator* _Right)
	{
		return t;
	}

	[SpecialName]
	internal static unsafe MapNodeAllocator* kpo(MapNodeAllocator* t, MapNodeAllocator* _Right)
	{
		return t;
	}

	internal static unsafe MapNodeAllocator* kpo(MapNodeAllocator* t)
	{
		return t;
	}

	internal static unsafe Record48Item34* SetMapValuePointer(MapNodeAllocator* t, Record48Item34* _Val)
	{
		return _Val;
	}

	internal static unsafe Record48Item34* qic(MapNodeAllocator* t, Record48Item34* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Returns the caller's storage untouched.
	/// </summary>
	internal static unsafe MapNodeAllocator* kpq(MapNodeAllocator* t, MapNodeAllocator* @as, NullTag tag)
	{
		return @as;
	}

	/// <summary>
	/// The 48-byte limit exposed on the base map allocator.
	/// </summary>
	internal static unsafe ulong kpr(MapNodeAllocatorBase* t)
	{
		return 384307168202282325uL;
	}

	/// <summary>
	/// Both overloads request _Count 48-byte elements. The extra pointer is unused.
	/// </summary>
	internal static unsafe Record48Item34* kps(MapNodeAllocatorBase* t, ulong _Count, void* __unnamed001)
	{
		return (Record48Item34*)iex(_Count, 48uL, true);
	}

	internal static unsafe Record48Item34* kps(MapNodeAllocatorBase* t, ulong _Count)
	{
		return (Record48Item34*)iex(_Count, 48uL, true);
	}

	/// <summary>
	/// Releases through iey with the 48-byte size kps uses.
	/// </summary>
	internal static unsafe void ReleaseMapAllocator(MapNodeAllocatorBase* t, Record48Item34* _Ptr, ulong _Count)
	{
		iey((void*)_Ptr, _Count, 48uL);
	}

	[SpecialName]
	internal static unsafe MapNodeAllocatorBase* kpu(MapNodeAllocatorBase* t, MapNodeAllocatorBase* _Right)
	{
		return t;
	}

	internal static unsafe MapNodeAllocatorBase* kpu(MapNodeAllocatorBase* t)
	{
		return t;
	}

	internal static unsafe Record48Item34* kpv(MapNodeAllocatorBase* t, Record48Item34* _Val)
	{
		return _Val;
	}

	internal static unsafe Record48Item34* qid(MapNodeAllocatorBase* t, Record48Item34* _Val)
	{
		return _Val;
	}

	/// <summary>
	/// Retypes a map node so its first 8 bytes read as a node pointer.
	/// </summary>
	internal static unsafe Record48Item34** ToSetNodeSlot(Record48Item34* _Pnode)
	{
		return (Record48Item34**)_Pnode;
	}

	/// <summary>
	/// Reads the first 8 bytes of a Record24Item76 as an OmneoNetworkAddress pointer. qii is
	/// identical.
	/// </summary>
	internal static unsafe OmneoNetworkAddress** ToSetRootPointer(Record24Item76* t)
	{
		return (OmneoNetworkAddress**)t;
	}

	internal static unsafe OmneoNetworkAddress** qii(Record24Item76* t)
	{
		return (OmneoNetworkAddress**)t;
	}

	/// <summary>
	/// Retyping only: krs, qij, krt and qik return t's address as links or allocator views.
	/// </summary>
	internal static unsafe SetTreeLinks* krs(Record24Item76* t)
	{
		return (SetTreeLinks*)t;
	}

	internal static unsafe SetTreeLinks* qij(Record24Item76* t)
	{
		return (SetTreeLinks*)t;
	}

	internal static unsafe SetNodeAllocator* krt(Record24Item76* t)
	{
		return (SetNodeAllocator*)t;
	}

	internal static unsafe SetNodeAllocator* qik(Record24Item76* t)
	{
		return (SetNodeAllocator*)t;
	}

	internal static unsafe void kru(Record24Item76* t, Record24Item76* _Right)
	{
	}

	internal static unsafe void krv(Record24Item76* t)
	{
	}

	internal static unsafe void FreeSetNodeLinks(Record24Item76* t, SetNodeAllocator* _Al)
	{
	}

	internal static unsafe void krx(Record24Item76* t, SetNodeAllocator* _Al)
	{
	}

	internal static unsafe void CompareSetNodeAddresses(NativeBlock24Part22* t, OmneoNetworkAddress* left, OmneoNetworkAddress* right)
	{
	}
}
