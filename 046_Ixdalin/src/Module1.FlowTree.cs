/*
 * Provides raw-memory helpers for three red-black trees that use 32-bit links, and for two map
 * wrappers and two allocators built on them. Each tree keeps a head pointer at offset 0 and a uint
 * size at offset 4. Each node has left, parent and right links at offsets 0, 4 and 8, a color byte
 * at 12, a nil flag at 13, and a value from offset 16 that starts with a 16-bit key. Constructors
 * replace the head with a sentinel node, erase walks the left spine and recurses into right
 * children, and swap exchanges only head and size. The map wrappers forward copy, clear and
 * comparison to a tree at their offset 4, and their iterators hold a node pointer at offset 4.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

internal unsafe partial class Module1
{
    /// <summary>
    /// Exchanges two trees by swapping only the head pointer and the size, so no node is copied and
    /// every node keeps its address. When both arguments are the same tree, nothing runs.
    /// TransferContainerBase is called on the two bases before any field is exchanged.
    /// </summary>
    internal static unsafe void Swap(std.TreeBase* t, std.TreeBase* _Right)
    {
        if (t != _Right)
        {
            TransferContainerBase((std._Container_base0*)t, (std._Container_base0*)_Right);
            std.Node148* head = *(std.Node148**)t;
            *(std.Node148**)t = *(std.Node148**)_Right;
            *(std.Node148**)_Right = head;
            // The size is swapped along with the head so that each count still matches the nodes
            // that tree now owns. For example, trees of 3 and 5 nodes end up reporting 5 and 3.
            uint size = *(uint*)((nint)t + 4);
            *(uint*)((nint)t + 4) = *(uint*)((nint)_Right + 4);
            *(uint*)((nint)_Right + 4) = size;
        }
    }

    /// <summary>
    /// The value starts at node+16 and the flow sits 4 bytes into it, so gtt receives node+20. The
    /// flow is cleaned up before the node is freed because it lives inside the node's memory.
    /// Reversing the two steps would make gtt read freed storage.
    /// </summary>
    internal static unsafe void DestroyNode(std.TreeBase* t, std.Node148* _Newnode)
    {
        std.Node148* value = (std.Node148*)((nint)_Newnode + 16);
        gtt((OmneoNetworkDanteFlow*)((nint)value + 4));
        delete(_Newnode);
    }

    /// <summary>
    /// This overload takes the nil sentinel type and has an empty body, so passing the sentinel
    /// never frees anything.
    /// </summary>
    internal static unsafe void DestroyNode(std.TreeBase* t, std.NilSentinel nil)
    {
    }

    /// <summary>
    /// Both link arguments are ignored. efb builds the copy from the value at offset 16 alone, and
    /// the new node is returned as efb produced it.
    /// </summary>
    internal static unsafe std.Node148* CopyNode(std.TreeBase* t, std.Node148* _Rootnode, std.NodeLink firstLink, std.NodeLink secondLink)
    {
        return efb((std.NodeAllocator*)t, (std.NodeValue*)((nint)_Rootnode + 16));
    }

    /// <summary>
    /// Frees a whole subtree. For each node on the left spine, the loop first recurses into the
    /// right child, then steps to the left child, then destroys the node it just left, so recursion
    /// depth grows only with right branches. The walk stops at a node whose nil flag at offset 13
    /// is nonzero, so the head sentinel is never freed here.
    /// </summary>
    internal static unsafe void EraseSubtree(std.TreeBase* t, std.Node148* _Rootnode)
    {
        std.Node148* node = _Rootnode;
        // A subtree that starts at a nil node is already empty, and the method returns without
        // freeing anything.
        if (*(sbyte*)((nint)_Rootnode + 13) == 0)
        {
            do
            {
                // The right subtree has to be erased first because its link is read from the node
                // that is about to be deleted.
                EraseSubtree(t, *(std.Node148**)((nint)node + 8));
                // The left link is saved before the delete, because the node's memory cannot be
                // read afterwards. Example: root R with a left child L gives pass 1 (erase R's nil
                // right, move to L, free R) and pass 2 (erase L's right, move to nil, free L), and
                // the loop then ends.
                node = *(std.Node148**)node;
                std.Node148* value = (std.Node148*)((nint)_Rootnode + 16);
                // This is the same per-node cleanup as DestroyNode: gtt runs on the flow at
                // node+20, and then the node is freed.
                gtt((OmneoNetworkDanteFlow*)((nint)value + 4));
                delete(_Rootnode);
                _Rootnode = node;
            }
            while (*(sbyte*)((nint)node + 13) == 0);
        }
    }

    /// <summary>
    /// The head node's three links serve as tree-wide slots. Its left link at offset 0 is returned
    /// here as the leftmost slot, its parent link at offset 4 as the root slot, and its right link
    /// at offset 8 as the rightmost slot.
    /// </summary>
    internal static unsafe std.Node148** GetLeftmost(std.TreeBase* t)
    {
        return (std.Node148**)(*(std.Node148**)t);
    }

    internal static unsafe std.Node148** GetRightmost(std.TreeBase* t)
    {
        // Like the other two accessors, this returns the address of the slot rather than the node
        // in it, so callers can overwrite the link in place.
        return (std.Node148**)((nint)(*(std.Node148**)t) + 8);
    }

    internal static unsafe std.Node148** GetRoot(std.TreeBase* t)
    {
        return (std.Node148**)((nint)(*(std.Node148**)t) + 4);
    }

    /// <summary>
    /// The key is the first ushort of a value, so the value pointer itself serves as the key
    /// pointer. GetNodeKey applies the same rule to a node by adding the value offset of 16.
    /// </summary>
    internal static unsafe ushort* GetKeyOfValue(std.TreeBase* t, std.NodeValue* _Val)
    {
        return (ushort*)_Val;
    }

    internal static unsafe ushort* GetNodeKey(std.TreeBase* t, std.Node148* _Pnode)
    {
        return (ushort*)((nint)_Pnode + 16);
    }

    /// <summary>
    /// The comparer and allocator arguments are unused. Head and size are zeroed, and then the head
    /// is replaced by the node dkx returns, while the size stays 0, so the tree starts empty. The
    /// other constructors in this file follow the same pattern, using dkx, dos or drn depending on
    /// the tree.
    /// </summary>
    internal static unsafe std.ValueAllocator* ConstructValueAllocator(std.ValueAllocator* t, std.Predicate* comparer, std.AllocatorArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Node148**)t = dkx((std.NodeAllocatorBase*)t);
        return t;
    }

    /// <summary>
    /// Returns the caller's buffer unchanged. Because SetComparer and SwapComparer are empty, no
    /// comparer state is ever stored, and there is nothing to copy out.
    /// </summary>
    internal static unsafe std.Predicate* GetComparer(std.ValueAllocator* t, std.Predicate* result)
    {
        return result;
    }

    /// <summary>
    /// Has an empty body: the tree stores no comparer, so there is nothing to set here or to
    /// exchange in SwapComparer.
    /// </summary>
    internal static unsafe void SetComparer(std.ValueAllocator* t, std.Predicate* comparer)
    {
    }

    internal static unsafe void SwapComparer(std.ValueAllocator* t, std.Predicate* comparer)
    {
    }

    internal static unsafe std.NodeAllocator* ConstructNodeAllocator(std.NodeAllocator* t, std.AllocatorArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Node148**)t = dkx((std.NodeAllocatorBase*)t);
        return t;
    }

    /// <summary>
    /// Releases only the node's memory and does not clean up the value. Nodes whose value holds a
    /// flow need DestroyNode so that gtt runs first.
    /// </summary>
    internal static unsafe void FreeNode(std.NodeAllocator* t, std.Node148* _Pnode)
    {
        delete(_Pnode);
    }

    internal static unsafe std.AllocatorArg* ConstructAllocatorArg(std.AllocatorArg* t)
    {
        return t;
    }

    internal static unsafe std.NodeAllocatorBase* ConstructNodeAllocatorBase(std.NodeAllocatorBase* t, std.AllocatorArg* allocator)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Node148**)t = dkx(t);
        return t;
    }

    /// <summary>
    /// Frees the head sentinel through the pointer at offset 0 and leaves the size field untouched.
    /// Other nodes linked from the head are not freed here, so they need EraseSubtree beforehand or
    /// they stay allocated.
    /// </summary>
    internal static unsafe void DestroyNodeAllocatorBase(std.NodeAllocatorBase* t)
    {
        delete(*(void**)t);
    }

    /// <summary>
    /// Both allocator hooks have empty bodies, so swapping or replacing an allocator never changes
    /// the tree.
    /// </summary>
    internal static unsafe void ChangeAllocator(std.NodeAllocatorBase* t, std.Node148Allocator* allocator)
    {
    }

    internal static unsafe void SwapAllocator(std.NodeAllocatorBase* t, std.NodeAllocatorBase* other)
    {
    }

    internal static unsafe void FreeNode(std.NodeAllocatorBase* t, std.Node148* _Pnode)
    {
        delete(_Pnode);
    }

    internal static unsafe std.Node148Allocator* GetAllocator(std.NodeAllocatorBase* t, std.Node148Allocator* result)
    {
        return result;
    }

    /// <summary>
    /// Zeroes two 4-byte words and allocates nothing, unlike the tree constructors, which also
    /// request a head node.
    /// </summary>
    internal static unsafe std.NodeListLink* ConstructNodeListLink(std.NodeListLink* t)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        return t;
    }

    /// <summary>
    /// The color byte sits at offset 12, just after the three 4-byte links. The nil flag is the
    /// next byte, at 13; EraseSubtree tests it to recognise the sentinel.
    /// </summary>
    internal static unsafe sbyte* GetColor(std.Node148* _Pnode)
    {
        return (sbyte*)_Pnode + 12;
    }

    internal static unsafe sbyte* GetIsNil(std.Node148* _Pnode)
    {
        return (sbyte*)_Pnode + 13;
    }

    /// <summary>
    /// The link accessors return slot addresses at offsets 0, 4 and 8, so callers can rewire a node
    /// by writing through them.
    /// </summary>
    internal static unsafe std.Node148** GetLeft(std.Node148* _Pnode)
    {
        return (std.Node148**)_Pnode;
    }

    internal static unsafe std.Node148** GetParent(std.Node148* _Pnode)
    {
        return (std.Node148**)((nint)_Pnode + 4);
    }

    internal static unsafe std.Node148** GetRight(std.Node148* _Pnode)
    {
        return (std.Node148**)((nint)_Pnode + 8);
    }

    /// <summary>
    /// The value area starts at offset 16, after the three links, the color byte and the nil byte,
    /// with padding up to the next 4-byte boundary.
    /// </summary>
    internal static unsafe std.NodeValue* GetValue(std.Node148* _Pnode)
    {
        return (std.NodeValue*)((nint)_Pnode + 16);
    }

    /// <summary>
    /// Reads the tree's uint size, which sits at offset 8 of the map (the tree at 4 plus the size
    /// at 4), and truncates it to 16 bits. For example, a size of 70000 reports 4464, because 70000
    /// - 65536 = 4464.
    /// </summary>
    internal static unsafe ushort GetCount(NativeDirectFlowMap* t)
    {
        return (ushort)(nuint)(*(int*)((nint)t + 8));
    }

    /// <summary>
    /// Copies the source's embedded tree into t's tree with hgi. The pointer check skips
    /// self-assignment, and t is returned so assignments can be chained.
    /// </summary>
    internal static unsafe NativeDirectFlowMap* Assign(NativeDirectFlowMap* t, NativeDirectFlowMap* source)
    {
        if (t != source)
        {
            hgi((std.TreeBase*)((nint)t + 4), (std.TreeBase*)((nint)source + 4));
        }
        return t;
    }

    /// <summary>
    /// Hands the embedded tree at offset 4 to djp. The map wrapper itself has no other state to
    /// reset.
    /// </summary>
    internal static unsafe void Clear(NativeDirectFlowMap* t)
    {
        djp((std.TreeBase*)((nint)t + 4));
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqual(NativeDirectFlowMap* t, NativeDirectFlowMap* rhs)
    {
        // Equality is whatever efj reports for the two embedded trees. IsNotEqual negates the same
        // call, so the two results always disagree with each other.
        return efj((std.TreeBase*)((nint)t + 4), (std.TreeBase*)((nint)rhs + 4));
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqual(NativeDirectFlowMap* t, NativeDirectFlowMap* rhs)
    {
        return !efj((std.TreeBase*)((nint)t + 4), (std.TreeBase*)((nint)rhs + 4)) ? true : false;
    }

    /// <summary>
    /// The iterator keeps its current node pointer at offset 4. The key is read from the start of
    /// that node's value, at node+16.
    /// </summary>
    internal static unsafe ushort* GetKey(NativeDirectFlowMap.Iterator* t)
    {
        return (ushort*)((nint)(*(void**)((nint)t + 4)) + 16);
    }

    internal static unsafe OmneoNetworkDanteFlow* GetFlow(NativeDirectFlowMap.Iterator* t)
    {
        // The flow sits 4 bytes past the key, at node+20. This is the same address DestroyNode
        // passes to gtt.
        return (OmneoNetworkDanteFlow*)((nint)(*(void**)((nint)t + 4)) + 20);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqual(NativeDirectFlowMap.Iterator* t, NativeDirectFlowMap.Iterator* rhs)
    {
        // Two iterators are equal exactly when they hold the same node pointer. The field is
        // compared as a 32-bit int, which matches the 4-byte links used throughout.
        return *(int*)((nint)t + 4) == *(int*)((nint)rhs + 4);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqual(NativeDirectFlowMap.Iterator* t, NativeDirectFlowMap.Iterator* rhs)
    {
        return (*(int*)((nint)t + 4) == *(int*)((nint)rhs + 4) ? false : true);
    }

    internal static unsafe NativeDirectFlowMap.Iterator* Increment(NativeDirectFlowMap.Iterator* t)
    {
        // Advances in place by passing the node handle at offset 4 to dya. The same iterator is
        // returned, so calls chain like a prefix increment.
        dya((std.NodeHandle*)((nint)t + 4));
        return t;
    }

    /// <summary>
    /// Every non-copying constructor overload of this tree ignores its predicate and allocator
    /// arguments and builds an empty tree whose head comes from dos.
    /// </summary>
    internal static unsafe std.TreeSet* ConstructTreeSet(std.TreeSet* t)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry24**)t = dos((std.TreeAllocatorBase*)t);
        return t;
    }

    internal static unsafe std.TreeSet* ConstructTreeSet(std.TreeSet* t, std.AllocatorLocalArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry24**)t = dos((std.TreeAllocatorBase*)t);
        return t;
    }

    internal static unsafe std.TreeSet* ConstructTreeSet(std.TreeSet* t, std.TreeSet* _Right, std.AllocatorLocalArg* _Al)
    {
        // The copying constructor does no setup of its own and leaves all of it to dmo, which
        // receives the source tree and the allocator argument.
        dmo((std.TreeBaseLocal*)t, (std.TreeBaseLocal*)_Right, _Al);
        return t;
    }

    internal static unsafe std.TreeSet* ConstructTreeSet(std.TreeSet* t, std.Predicate* _Pred)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry24**)t = dos((std.TreeAllocatorBase*)t);
        return t;
    }

    internal static unsafe std.TreeSet* ConstructTreeSet(std.TreeSet* t, std.Predicate* _Pred, std.AllocatorLocalArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry24**)t = dos((std.TreeAllocatorBase*)t);
        return t;
    }

    internal static unsafe std.TreeSet* CopyAssign(std.TreeSet* t, std.TreeSet* _Right)
    {
        // Forwards to hgt through the base view of both trees. This wrapper has no self-assignment
        // check of its own.
        hgt((std.TreeBaseLocal*)t, (std.TreeBaseLocal*)_Right);
        return t;
    }

    internal static unsafe std.TreeSet* MoveConstructTreeSet(std.TreeSet* t, std.TreeSet* _Right, std.AllocatorLocalArg* _Al)
    {
        hgs((std.TreeBaseLocal*)t, (std.TreeBaseLocal*)_Right, _Al);
        return t;
    }

    internal static unsafe std.TreeSet* MoveAssign(std.TreeSet* t, std.TreeSet* _Right)
    {
        // Reinterprets both trees as the base type, whose MoveAssign handles the self-move check.
        MoveAssign((std.TreeBaseLocal*)t, (std.TreeBaseLocal*)_Right);
        return t;
    }

    internal static unsafe void Swap(std.TreeSet* t, std.TreeSet* _Right)
    {
        Swap((std.TreeBaseLocal*)t, (std.TreeBaseLocal*)_Right);
    }

    internal static unsafe std.TreeBaseLocal* ConstructTreeBaseLocal(std.TreeBaseLocal* t, std.Predicate* _Parg, std.AllocatorLocalArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry24**)t = dos((std.TreeAllocatorBase*)t);
        return t;
    }

    /// <summary>
    /// Order matters here. dnk runs on t while it still holds its own tree, and only afterwards
    /// does SwapAll exchange head and size, so _Right ends up with whatever t held after dnk. A
    /// self-move is skipped entirely, because SwapAll has no self-check.
    /// </summary>
    internal static unsafe std.TreeBaseLocal* MoveAssign(std.TreeBaseLocal* t, std.TreeBaseLocal* _Right)
    {
        if (t != _Right)
        {
            dnk(t);
            SwapAll(t, _Right);
        }
        return t;
    }

    /// <summary>
    /// Performs the same exchange as Swap but without the pointer check. If both arguments are the
    /// same tree, each field is swapped with itself and stays unchanged.
    /// </summary>
    internal static unsafe void SwapAll(std.TreeBaseLocal* t, std.TreeBaseLocal* _Right)
    {
        TransferContainerBase((std._Container_base0*)t, (std._Container_base0*)_Right);
        std.Entry24* head = *(std.Entry24**)t;
        *(std.Entry24**)t = *(std.Entry24**)_Right;
        *(std.Entry24**)_Right = head;
        uint size = *(uint*)((nint)t + 4);
        *(uint*)((nint)t + 4) = *(uint*)((nint)_Right + 4);
        *(uint*)((nint)_Right + 4) = size;
    }

    /// <summary>
    /// egc receives the position, the value and axf, and writes the new cursor into result. That
    /// same buffer is returned.
    /// </summary>
    internal static unsafe std.NodeCursorB* InsertAt(std.TreeBaseLocal* t, std.NodeCursorB* result, std.InsertPosition _Where, std.NodeValueB* _Val)
    {
        egc(t, result, _Where, _Val, axf);
        return result;
    }

    /// <summary>
    /// A node is allocated with dom first. ege then receives both the node's value address
    /// (node+16) and the node itself, so it fills storage that already belongs to a node.
    /// </summary>
    internal static unsafe std.NodeCursorB* EmplaceAt(std.TreeBaseLocal* t, std.NodeCursorB* result, std.InsertPosition _Where)
    {
        std.Entry24* pnode = dom((std.TreeAllocatorLocal*)t);
        ege(t, result, _Where, (std.NodeValueB*)((nint)pnode + 16), pnode);
        return result;
    }

    internal static unsafe std.NodeCursorB* End(std.TreeBaseLocal* t, std.NodeCursorB* result)
    {
        *(int*)result = *(int*)t;
        return result;
    }

    internal static unsafe std.InsertPosition* End(std.TreeBaseLocal* t, std.InsertPosition* result)
    {
        *(int*)result = *(int*)t;
        return result;
    }

    internal static unsafe std.InsertPosition* ConstEnd(std.TreeBaseLocal* t, std.InsertPosition* result)
    {
        *(int*)result = *(int*)t;
        return result;
    }

    internal static unsafe uint GetSize(std.TreeBaseLocal* t)
    {
        // Returns the full 32-bit size, with no truncation, unlike the map wrappers' GetCount.
        // IsEmpty tests the same field against 0.
        return *(uint*)((nint)t + 4);
    }

    internal static unsafe uint GetMaxSize(std.TreeBaseLocal* t)
    {
        // Uses the same limit as Allocate on AllocatorBase below, where count * 24 must fit in 32
        // bits: 178956970 * 24 = 4294967280 fits, and one more element would not.
        return 178956970u;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEmpty(std.TreeBaseLocal* t)
    {
        return *(int*)((nint)t + 4) == 0 ? true : false;
    }

    internal static unsafe std.AllocatorLocalArg* GetAllocator(std.TreeBaseLocal* t, std.AllocatorLocalArg* result)
    {
        // These accessors return the caller's buffer unchanged, because the tree keeps no
        // allocator or comparer state to copy.
        return result;
    }

    internal static unsafe std.Predicate* GetKeyComparer(std.TreeBaseLocal* t, std.Predicate* result)
    {
        return result;
    }

    internal static unsafe std.TreeComparer.value_compare* GetValueComparer(std.TreeBaseLocal* t, std.TreeComparer.value_compare* result)
    {
        return result;
    }

    internal static unsafe std.NodeCursorB* InsertAtMoved(std.TreeBaseLocal* t, std.NodeCursorB* result, std.InsertPosition _Where, std.NodeValueB* _Val)
    {
        // Has the same shape as InsertAt, but forwards to egg instead of egc, still passing axf.
        egg(t, result, _Where, _Val, axf);
        return result;
    }

    internal static unsafe std.NodeCursorB* LowerBound(std.TreeBaseLocal* t, std.NodeCursorB* result, ushort* _Keyval)
    {
        *(std.Entry24**)result = hgw(t, _Keyval);
        return result;
    }

    internal static unsafe std.InsertPosition* LowerBound(std.TreeBaseLocal* t, std.InsertPosition* result, ushort* _Keyval)
    {
        *(std.Entry24**)result = dnv(t, _Keyval);
        return result;
    }

    internal static unsafe std.NodeCursorB* UpperBound(std.TreeBaseLocal* t, std.NodeCursorB* result, ushort* _Keyval)
    {
        *(std.Entry24**)result = hgx(t, _Keyval);
        return result;
    }

    internal static unsafe std.InsertPosition* UpperBound(std.TreeBaseLocal* t, std.InsertPosition* result, ushort* _Keyval)
    {
        *(std.Entry24**)result = dob(t, _Keyval);
        return result;
    }

    internal static unsafe void Swap(std.TreeBaseLocal* t, std.TreeBaseLocal* _Right)
    {
        if (t != _Right)
        {
            TransferContainerBase((std._Container_base0*)t, (std._Container_base0*)_Right);
            std.Entry24* head = *(std.Entry24**)t;
            *(std.Entry24**)t = *(std.Entry24**)_Right;
            *(std.Entry24**)_Right = head;
            uint size = *(uint*)((nint)t + 4);
            *(uint*)((nint)t + 4) = *(uint*)((nint)_Right + 4);
            *(uint*)((nint)_Right + 4) = size;
        }
    }

    /// <summary>
    /// Unlike the two trees that hold flows, this one frees the node with no value cleanup before
    /// the delete.
    /// </summary>
    internal static unsafe void DestroyNode(std.TreeBaseLocal* t, std.Entry24* _Newnode)
    {
        delete(_Newnode);
    }

    internal static unsafe void DestroyNode(std.TreeBaseLocal* t, std.NilSentinel nil)
    {
    }

    internal static unsafe std.Entry24* CopyNode(std.TreeBaseLocal* t, std.Entry24* _Rootnode, std.NodeLink firstLink, std.NodeLink secondLink)
    {
        // Builds the copy with ego from the value at offset 16 and ignores both link arguments.
        return ego((std.TreeAllocatorLocal*)t, (std.NodeValueB*)((nint)_Rootnode + 16));
    }

    /// <summary>
    /// Uses the same walk as the first tree's EraseSubtree: recursion into right children,
    /// iteration along the left spine, and a stop at the nil flag at offset 13. Each node is freed
    /// with no value cleanup.
    /// </summary>
    internal static unsafe void EraseSubtree(std.TreeBaseLocal* t, std.Entry24* _Rootnode)
    {
        std.Entry24* node = _Rootnode;
        if (*(sbyte*)((nint)_Rootnode + 13) == 0)
        {
            do
            {
                EraseSubtree(t, *(std.Entry24**)((nint)node + 8));
                // The left link has to be read before the delete below, because the node is
                // unreadable afterwards.
                node = *(std.Entry24**)node;
                delete(_Rootnode);
                _Rootnode = node;
            }
            while (*(sbyte*)((nint)node + 13) == 0);
        }
    }

    internal static unsafe std.Entry24** GetLeftmost(std.TreeBaseLocal* t)
    {
        // The head's three links again act as the leftmost slot (offset 0), the root slot (offset
        // 4) and the rightmost slot (offset 8).
        return (std.Entry24**)(*(std.Entry24**)t);
    }

    internal static unsafe std.Entry24** GetRightmost(std.TreeBaseLocal* t)
    {
        return (std.Entry24**)((nint)(*(std.Entry24**)t) + 8);
    }

    internal static unsafe std.Entry24** GetRoot(std.TreeBaseLocal* t)
    {
        return (std.Entry24**)((nint)(*(std.Entry24**)t) + 4);
    }

    /// <summary>
    /// Here too the key is the first ushort of the value, so the value pointer is returned as the
    /// key pointer.
    /// </summary>
    internal static unsafe ushort* GetKeyOfValue(std.TreeBaseLocal* t, std.NodeValueB* _Val)
    {
        return (ushort*)_Val;
    }

    internal static unsafe ushort* GetNodeKey(std.TreeBaseLocal* t, std.Entry24* _Pnode)
    {
        return (ushort*)((nint)_Pnode + 16);
    }

    /// <summary>
    /// The comparer and allocator arguments are unused. The result is an empty tree with a head
    /// from dos.
    /// </summary>
    internal static unsafe std.TreeAllocatorHelper* ConstructTreeAllocatorHelper(std.TreeAllocatorHelper* t, std.Predicate* comparer, std.AllocatorLocalArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry24**)t = dos((std.TreeAllocatorBase*)t);
        return t;
    }

    /// <summary>
    /// Returns the caller's buffer unchanged, and the comparer setters below have empty bodies, so
    /// no comparer state exists.
    /// </summary>
    internal static unsafe std.Predicate* GetComparer(std.TreeAllocatorHelper* t, std.Predicate* result)
    {
        return result;
    }

    internal static unsafe void SetComparer(std.TreeAllocatorHelper* t, std.Predicate* comparer)
    {
    }

    internal static unsafe void SwapComparer(std.TreeAllocatorHelper* t, std.Predicate* comparer)
    {
    }

    internal static unsafe std.TreeAllocatorLocal* ConstructTreeAllocatorLocal(std.TreeAllocatorLocal* t, std.AllocatorLocalArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry24**)t = dos((std.TreeAllocatorBase*)t);
        return t;
    }

    /// <summary>
    /// Only the node's memory is released; nothing in the value is cleaned up.
    /// </summary>
    internal static unsafe void FreeNode(std.TreeAllocatorLocal* t, std.Entry24* _Pnode)
    {
        delete(_Pnode);
    }

    internal static unsafe std.AllocatorLocalArg* ConstructAllocatorLocalArg(std.AllocatorLocalArg* t)
    {
        return t;
    }

    /// <summary>
    /// Passes itself to dos, which supplies the head node stored at offset 0.
    /// </summary>
    internal static unsafe std.TreeAllocatorBase* ConstructTreeAllocatorBase(std.TreeAllocatorBase* t, std.AllocatorLocalArg* allocator)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry24**)t = dos(t);
        return t;
    }

    internal static unsafe void DestroyTreeAllocatorBase(std.TreeAllocatorBase* t)
    {
        // Frees only the head sentinel at offset 0. Any remaining nodes must be erased beforehand.
        delete(*(void**)t);
    }

    /// <summary>
    /// Both allocator hooks have empty bodies, so they never change the tree.
    /// </summary>
    internal static unsafe void ChangeAllocator(std.TreeAllocatorBase* t, std.AllocatorValue* allocator)
    {
    }

    internal static unsafe void SwapAllocator(std.TreeAllocatorBase* t, std.TreeAllocatorBase* other)
    {
    }

    internal static unsafe void FreeNode(std.TreeAllocatorBase* t, std.Entry24* _Pnode)
    {
        delete(_Pnode);
    }

    internal static unsafe std.AllocatorValue* GetAllocator(std.TreeAllocatorBase* t, std.AllocatorValue* result)
    {
        return result;
    }

    /// <summary>
    /// Zeroes two words and allocates nothing.
    /// </summary>
    internal static unsafe std.NodeAllocatorLink* ConstructNodeAllocatorLink(std.NodeAllocatorLink* t)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        return t;
    }

    /// <summary>
    /// Uses the same node layout as the first tree: color at 12, nil flag at 13, links at 0, 4 and
    /// 8, and the value at 16.
    /// </summary>
    internal static unsafe sbyte* GetColor(std.Entry24* _Pnode)
    {
        return (sbyte*)_Pnode + 12;
    }

    internal static unsafe sbyte* GetIsNil(std.Entry24* _Pnode)
    {
        return (sbyte*)_Pnode + 13;
    }

    internal static unsafe std.Entry24** GetLeft(std.Entry24* _Pnode)
    {
        return (std.Entry24**)_Pnode;
    }

    internal static unsafe std.Entry24** GetParent(std.Entry24* _Pnode)
    {
        return (std.Entry24**)((nint)_Pnode + 4);
    }

    internal static unsafe std.Entry24** GetRight(std.Entry24* _Pnode)
    {
        return (std.Entry24**)((nint)_Pnode + 8);
    }

    internal static unsafe std.NodeValueB* GetValue(std.Entry24* _Pnode)
    {
        return (std.NodeValueB*)((nint)_Pnode + 16);
    }

    /// <summary>
    /// Every non-copying constructor overload of the multi-map ignores its arguments and builds an
    /// empty tree whose head comes from drn.
    /// </summary>
    internal static unsafe std.TreeMultiMap* ConstructTreeMultiMap(std.TreeMultiMap* t)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry136**)t = drn((std.TreeMultiStorage*)t);
        return t;
    }

    internal static unsafe std.TreeMultiMap* ConstructTreeMultiMap(std.TreeMultiMap* t, std.TreeMultiArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry136**)t = drn((std.TreeMultiStorage*)t);
        return t;
    }

    internal static unsafe std.TreeMultiMap* ConstructTreeMultiMap(std.TreeMultiMap* t, std.TreeMultiMap* _Right, std.TreeMultiArg* _Al)
    {
        // All setup for the copying constructor happens in dpj, which receives the source tree and
        // the allocator argument.
        dpj((std.TreeMultiBase*)t, (std.TreeMultiBase*)_Right, _Al);
        return t;
    }

    internal static unsafe std.TreeMultiMap* ConstructTreeMultiMap(std.TreeMultiMap* t, std.Predicate* _Pred)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry136**)t = drn((std.TreeMultiStorage*)t);
        return t;
    }

    internal static unsafe std.TreeMultiMap* ConstructTreeMultiMap(std.TreeMultiMap* t, std.Predicate* _Pred, std.TreeMultiArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry136**)t = drn((std.TreeMultiStorage*)t);
        return t;
    }

    internal static unsafe std.TreeMultiMap* CopyAssign(std.TreeMultiMap* t, std.TreeMultiMap* _Right)
    {
        // Copy assignment forwards to hhe. The map wrapper's Assign uses the same routine, so both
        // share one copy path.
        hhe((std.TreeMultiBase*)t, (std.TreeMultiBase*)_Right);
        return t;
    }

    internal static unsafe std.TreeMultiMap* MoveConstructTreeMultiMap(std.TreeMultiMap* t, std.TreeMultiMap* _Right, std.TreeMultiArg* _Al)
    {
        hhd((std.TreeMultiBase*)t, (std.TreeMultiBase*)_Right, _Al);
        return t;
    }

    internal static unsafe std.TreeMultiMap* MoveAssign(std.TreeMultiMap* t, std.TreeMultiMap* _Right)
    {
        // Forwards to the base MoveAssign, which skips self-moves.
        MoveAssign((std.TreeMultiBase*)t, (std.TreeMultiBase*)_Right);
        return t;
    }

    internal static unsafe void Swap(std.TreeMultiMap* t, std.TreeMultiMap* _Right)
    {
        Swap((std.TreeMultiBase*)t, (std.TreeMultiBase*)_Right);
    }

    internal static unsafe std.TreeMultiBase* ConstructTreeMultiBase(std.TreeMultiBase* t, std.Predicate* _Parg, std.TreeMultiArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry136**)t = drn((std.TreeMultiStorage*)t);
        return t;
    }

    /// <summary>
    /// As with the other tree, dqf runs on t before SwapAll, so its effect applies to t's old
    /// contents. _Right then receives what remains of them.
    /// </summary>
    internal static unsafe std.TreeMultiBase* MoveAssign(std.TreeMultiBase* t, std.TreeMultiBase* _Right)
    {
        if (t != _Right)
        {
            dqf(t);
            SwapAll(t, _Right);
        }
        return t;
    }

    /// <summary>
    /// Exchanges head and size unconditionally. Equal arguments leave both fields unchanged.
    /// </summary>
    internal static unsafe void SwapAll(std.TreeMultiBase* t, std.TreeMultiBase* _Right)
    {
        TransferContainerBase((std._Container_base0*)t, (std._Container_base0*)_Right);
        std.Entry136* head = *(std.Entry136**)t;
        *(std.Entry136**)t = *(std.Entry136**)_Right;
        *(std.Entry136**)_Right = head;
        uint size = *(uint*)((nint)t + 4);
        *(uint*)((nint)t + 4) = *(uint*)((nint)_Right + 4);
        *(uint*)((nint)_Right + 4) = size;
    }

    internal static unsafe std.TreeIterator* InsertAt(std.TreeMultiBase* t, std.TreeIterator* result, std.EntryIterator _Where, std.EntryValue* _Val)
    {
        // ehk receives the position, the value and axf, and the cursor it writes into result is
        // returned.
        ehk(t, result, _Where, _Val, axf);
        return result;
    }

    internal static unsafe std.TreeIterator* EmplaceAt(std.TreeMultiBase* t, std.TreeIterator* result, std.EntryIterator _Where)
    {
        // The node comes from drh first. ehm then receives its value address (node+16) together
        // with the node.
        std.Entry136* pnode = drh((std.TreeMultiNodeAllocator*)t);
        ehm(t, result, _Where, (std.EntryValue*)((nint)pnode + 16), pnode);
        return result;
    }

    internal static unsafe std.TreeIterator* End(std.TreeMultiBase* t, std.TreeIterator* result)
    {
        *(int*)result = *(int*)t;
        return result;
    }

    internal static unsafe std.EntryIterator* End(std.TreeMultiBase* t, std.EntryIterator* result)
    {
        *(int*)result = *(int*)t;
        return result;
    }

    internal static unsafe std.EntryIterator* ConstEnd(std.TreeMultiBase* t, std.EntryIterator* result)
    {
        *(int*)result = *(int*)t;
        return result;
    }

    internal static unsafe uint GetSize(std.TreeMultiBase* t)
    {
        // Returns the full uint size. IsEmpty compares the same field with 0.
        return *(uint*)((nint)t + 4);
    }

    internal static unsafe uint GetMaxSize(std.TreeMultiBase* t)
    {
        // Returns a constant, independent of t, that is different from the other tree's limit.
        return 31580641u;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEmpty(std.TreeMultiBase* t)
    {
        return *(int*)((nint)t + 4) == 0 ? true : false;
    }

    internal static unsafe std.TreeMultiArg* GetAllocator(std.TreeMultiBase* t, std.TreeMultiArg* result)
    {
        return result;
    }

    internal static unsafe std.Predicate* GetKeyComparer(std.TreeMultiBase* t, std.Predicate* result)
    {
        return result;
    }

    internal static unsafe std.LocalFlowComparer.value_compare* GetValueComparer(std.TreeMultiBase* t, std.LocalFlowComparer.value_compare* result)
    {
        return result;
    }

    internal static unsafe std.TreeIterator* InsertAtMoved(std.TreeMultiBase* t, std.TreeIterator* result, std.EntryIterator _Where, std.EntryValue* _Val)
    {
        // Has the same shape as InsertAt but goes through eho.
        eho(t, result, _Where, _Val, axf);
        return result;
    }

    internal static unsafe std.TreeIterator* LowerBound(std.TreeMultiBase* t, std.TreeIterator* result, ushort* _Keyval)
    {
        *(std.Entry136**)result = hhh(t, _Keyval);
        return result;
    }

    internal static unsafe std.EntryIterator* LowerBound(std.TreeMultiBase* t, std.EntryIterator* result, ushort* _Keyval)
    {
        *(std.Entry136**)result = dqq(t, _Keyval);
        return result;
    }

    internal static unsafe std.TreeIterator* UpperBound(std.TreeMultiBase* t, std.TreeIterator* result, ushort* _Keyval)
    {
        *(std.Entry136**)result = hhi(t, _Keyval);
        return result;
    }

    internal static unsafe std.EntryIterator* UpperBound(std.TreeMultiBase* t, std.EntryIterator* result, ushort* _Keyval)
    {
        *(std.Entry136**)result = dqw(t, _Keyval);
        return result;
    }

    internal static unsafe void Swap(std.TreeMultiBase* t, std.TreeMultiBase* _Right)
    {
        if (t != _Right)
        {
            TransferContainerBase((std._Container_base0*)t, (std._Container_base0*)_Right);
            std.Entry136* head = *(std.Entry136**)t;
            *(std.Entry136**)t = *(std.Entry136**)_Right;
            *(std.Entry136**)_Right = head;
            uint size = *(uint*)((nint)t + 4);
            *(uint*)((nint)t + 4) = *(uint*)((nint)_Right + 4);
            *(uint*)((nint)_Right + 4) = size;
        }
    }

    /// <summary>
    /// The value starts at node+16, and its flow 4 bytes later, at node+20. gtv cleans that flow up
    /// before the node is freed.
    /// </summary>
    internal static unsafe void DestroyNode(std.TreeMultiBase* t, std.Entry136* _Newnode)
    {
        std.Entry136* value = (std.Entry136*)((nint)_Newnode + 16);
        gtv((OmneoNetworkDanteLocalFlow*)((nint)value + 4));
        delete(_Newnode);
    }

    internal static unsafe void DestroyNode(std.TreeMultiBase* t, std.NilSentinel nil)
    {
    }

    internal static unsafe std.Entry136* CopyNode(std.TreeMultiBase* t, std.Entry136* _Rootnode, std.NodeLink firstLink, std.NodeLink secondLink)
    {
        // Builds the copy with ehw from the value at offset 16 and ignores both link arguments.
        return ehw((std.TreeMultiNodeAllocator*)t, (std.EntryValue*)((nint)_Rootnode + 16));
    }

    /// <summary>
    /// Uses the same erase walk as the other trees. Each node gets gtv on its flow at node+20
    /// before the delete, and the nil flag at offset 13 ends the walk.
    /// </summary>
    internal static unsafe void EraseSubtree(std.TreeMultiBase* t, std.Entry136* _Rootnode)
    {
        std.Entry136* node = _Rootnode;
        if (*(sbyte*)((nint)_Rootnode + 13) == 0)
        {
            do
            {
                EraseSubtree(t, *(std.Entry136**)((nint)node + 8));
                // The left link is saved first, because the delete below makes the node
                // unreadable.
                node = *(std.Entry136**)node;
                std.Entry136* value = (std.Entry136*)((nint)_Rootnode + 16);
                gtv((OmneoNetworkDanteLocalFlow*)((nint)value + 4));
                delete(_Rootnode);
                _Rootnode = node;
            }
            while (*(sbyte*)((nint)node + 13) == 0);
        }
    }

    internal static unsafe std.Entry136** GetLeftmost(std.TreeMultiBase* t)
    {
        // The head's links give the leftmost, root and rightmost slots at offsets 0, 4 and 8.
        return (std.Entry136**)(*(std.Entry136**)t);
    }

    internal static unsafe std.Entry136** GetRightmost(std.TreeMultiBase* t)
    {
        return (std.Entry136**)((nint)(*(std.Entry136**)t) + 8);
    }

    internal static unsafe std.Entry136** GetRoot(std.TreeMultiBase* t)
    {
        return (std.Entry136**)((nint)(*(std.Entry136**)t) + 4);
    }

    /// <summary>
    /// The key is the first ushort of the value.
    /// </summary>
    internal static unsafe ushort* GetKeyOfValue(std.TreeMultiBase* t, std.EntryValue* _Val)
    {
        return (ushort*)_Val;
    }

    internal static unsafe ushort* GetNodeKey(std.TreeMultiBase* t, std.Entry136* _Pnode)
    {
        return (ushort*)((nint)_Pnode + 16);
    }

    /// <summary>
    /// The comparer and allocator arguments are unused. The result is an empty tree whose head
    /// comes from drn.
    /// </summary>
    internal static unsafe std.TreeMultiAllocator* ConstructTreeMultiAllocator(std.TreeMultiAllocator* t, std.Predicate* comparer, std.TreeMultiArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry136**)t = drn((std.TreeMultiStorage*)t);
        return t;
    }

    /// <summary>
    /// No comparer state exists, so the caller's buffer is returned unchanged.
    /// </summary>
    internal static unsafe std.Predicate* GetComparer(std.TreeMultiAllocator* t, std.Predicate* result)
    {
        return result;
    }

    internal static unsafe void SetComparer(std.TreeMultiAllocator* t, std.Predicate* comparer)
    {
    }

    internal static unsafe void SwapComparer(std.TreeMultiAllocator* t, std.Predicate* comparer)
    {
    }

    internal static unsafe std.TreeMultiNodeAllocator* ConstructTreeMultiNodeAllocator(std.TreeMultiNodeAllocator* t, std.TreeMultiArg* _Al)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry136**)t = drn((std.TreeMultiStorage*)t);
        return t;
    }

    /// <summary>
    /// Frees memory only. The flow inside the value needs DestroyNode for its gtv cleanup.
    /// </summary>
    internal static unsafe void FreeNode(std.TreeMultiNodeAllocator* t, std.Entry136* _Pnode)
    {
        delete(_Pnode);
    }

    internal static unsafe std.TreeMultiArg* ConstructTreeMultiArg(std.TreeMultiArg* t)
    {
        return t;
    }

    /// <summary>
    /// Passes itself to drn, which supplies the head at offset 0, and leaves the size at 0.
    /// </summary>
    internal static unsafe std.TreeMultiStorage* ConstructTreeMultiStorage(std.TreeMultiStorage* t, std.TreeMultiArg* allocator)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        *(std.Entry136**)t = drn(t);
        return t;
    }

    internal static unsafe void DestroyTreeMultiStorage(std.TreeMultiStorage* t)
    {
        // Frees only the head sentinel. Other nodes need EraseSubtree first.
        delete(*(void**)t);
    }

    /// <summary>
    /// Both allocator hooks have empty bodies.
    /// </summary>
    internal static unsafe void ChangeAllocator(std.TreeMultiStorage* t, std.Entry136Allocator* allocator)
    {
    }

    internal static unsafe void SwapAllocator(std.TreeMultiStorage* t, std.TreeMultiStorage* other)
    {
    }

    internal static unsafe void FreeNode(std.TreeMultiStorage* t, std.Entry136* _Pnode)
    {
        delete(_Pnode);
    }

    internal static unsafe std.Entry136Allocator* GetAllocator(std.TreeMultiStorage* t, std.Entry136Allocator* result)
    {
        return result;
    }

    /// <summary>
    /// Zeroes two words and allocates nothing.
    /// </summary>
    internal static unsafe std.EntryListLink* ConstructEntryListLink(std.EntryListLink* t)
    {
        *(int*)t = 0;
        *(int*)((nint)t + 4) = 0;
        return t;
    }

    /// <summary>
    /// Uses the same node layout: color at 12, nil flag at 13, links at 0, 4 and 8, and the value
    /// at 16.
    /// </summary>
    internal static unsafe sbyte* GetColor(std.Entry136* _Pnode)
    {
        return (sbyte*)_Pnode + 12;
    }

    internal static unsafe sbyte* GetIsNil(std.Entry136* _Pnode)
    {
        return (sbyte*)_Pnode + 13;
    }

    internal static unsafe std.Entry136** GetLeft(std.Entry136* _Pnode)
    {
        return (std.Entry136**)_Pnode;
    }

    internal static unsafe std.Entry136** GetParent(std.Entry136* _Pnode)
    {
        return (std.Entry136**)((nint)_Pnode + 4);
    }

    internal static unsafe std.Entry136** GetRight(std.Entry136* _Pnode)
    {
        return (std.Entry136**)((nint)_Pnode + 8);
    }

    internal static unsafe std.EntryValue* GetValue(std.Entry136* _Pnode)
    {
        return (std.EntryValue*)((nint)_Pnode + 16);
    }

    /// <summary>
    /// Reads the size at map offset 8 and truncates it to 16 bits. For example, 65540 entries
    /// report 4.
    /// </summary>
    internal static unsafe ushort GetCount(NativeLocalFlowMap* t)
    {
        return (ushort)(nuint)(*(int*)((nint)t + 8));
    }

    /// <summary>
    /// Copies through hhe, the same routine CopyAssign uses. Self-assignment is skipped.
    /// </summary>
    internal static unsafe NativeLocalFlowMap* Assign(NativeLocalFlowMap* t, NativeLocalFlowMap* source)
    {
        if (t != source)
        {
            hhe((std.TreeMultiBase*)((nint)t + 4), (std.TreeMultiBase*)((nint)source + 4));
        }
        return t;
    }

    internal static unsafe void Clear(NativeLocalFlowMap* t)
    {
        // Uses dqf, the same call MoveAssign makes on its target before swapping.
        dqf((std.TreeMultiBase*)((nint)t + 4));
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqual(NativeLocalFlowMap* t, NativeLocalFlowMap* rhs)
    {
        // eie decides equality, and IsNotEqual negates the same call.
        return eie((std.TreeMultiBase*)((nint)t + 4), (std.TreeMultiBase*)((nint)rhs + 4));
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqual(NativeLocalFlowMap* t, NativeLocalFlowMap* rhs)
    {
        return !eie((std.TreeMultiBase*)((nint)t + 4), (std.TreeMultiBase*)((nint)rhs + 4)) ? true : false;
    }

    /// <summary>
    /// The iterator's node pointer is at offset 4, and the key is the first ushort of the value at
    /// node+16.
    /// </summary>
    internal static unsafe ushort* GetKey(NativeLocalFlowMap.Iterator* t)
    {
        return (ushort*)((nint)(*(void**)((nint)t + 4)) + 16);
    }

    internal static unsafe OmneoNetworkDanteLocalFlow* GetFlow(NativeLocalFlowMap.Iterator* t)
    {
        // The local flow sits at node+20, the address DestroyNode passes to gtv.
        return (OmneoNetworkDanteLocalFlow*)((nint)(*(void**)((nint)t + 4)) + 20);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsEqual(NativeLocalFlowMap.Iterator* t, NativeLocalFlowMap.Iterator* rhs)
    {
        // Iterators are equal only when they hold the same node pointer.
        return *(int*)((nint)t + 4) == *(int*)((nint)rhs + 4);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsNotEqual(NativeLocalFlowMap.Iterator* t, NativeLocalFlowMap.Iterator* rhs)
    {
        return (*(int*)((nint)t + 4) == *(int*)((nint)rhs + 4) ? false : true);
    }

    internal static unsafe NativeLocalFlowMap.Iterator* Increment(NativeLocalFlowMap.Iterator* t)
    {
        // dyn advances the node handle at offset 4 in place, and the same iterator is returned.
        dyn((std.EntryHandle*)((nint)t + 4));
        return t;
    }

    /// <summary>
    /// Cleans up the flow 4 bytes into a key-value pair, the position the node destroyers use, and
    /// frees no memory.
    /// </summary>
    internal static unsafe void Destroy(std.FlowKey* t)
    {
        gtt((OmneoNetworkDanteFlow*)((nint)t + 4));
    }

    internal static unsafe void Destroy(std.LocalFlowKey* t)
    {
        gtv((OmneoNetworkDanteLocalFlow*)((nint)t + 4));
    }

    /// <summary>
    /// Performs a strict less-than on the 16-bit keys. For example, 3 against 7 is true, while 7
    /// against 7 is false both ways, so equal keys count as equivalent.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsLess(std.Predicate* t, ushort* _Left, ushort* _Right)
    {
        return *_Left < *_Right ? true : false;
    }

    /// <summary>
    /// Returns t unchanged, because the allocator carries no state to copy.
    /// </summary>
    [SpecialName]
    internal static unsafe std.AddressAllocator* AssignAddressAllocator(std.AddressAllocator* t, std.AddressAllocator* other)
    {
        return t;
    }

    internal static unsafe std.AddressAllocatorBase* SelectAllocator(std.AddressAllocatorBase* t, std.AddressAllocatorBase* result)
    {
        return result;
    }

    internal static unsafe std.AddressAllocatorBase* ConstructAddressAllocatorBase(std.AddressAllocatorBase* t)
    {
        return t;
    }

    internal static unsafe OmneoNetworkAddress* Allocate(std.AddressAllocatorBase* t, uint _Count)
    {
        void* memory = null;
        if (_Count != 0)
        {
            if (_Count <= 82595524)
            {
                memory = @new(_Count * 52);
            }
            if (memory == null)
            {
                gjb();
                return null;
            }
        }
        return (OmneoNetworkAddress*)memory;
    }

    internal static unsafe void Deallocate(std.AddressAllocatorBase* t, OmneoNetworkAddress* _Ptr, uint _Count)
    {
        // The count is ignored, and the pointer alone goes to delete.
        delete(_Ptr);
    }

    /// <summary>
    /// Runs grg on the element at _Ptr. The flag becomes true when _Ptr is null or once grg
    /// returns, so the two-argument delete in finally runs only if grg leaves by an exception. A
    /// normal return releases no memory.
    /// </summary>
    internal static unsafe void Destroy(std.AddressAllocatorBase* t, OmneoNetworkAddress* _Ptr)
    {
        OmneoNetworkAddress* ptr = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                grg(_Ptr);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete((void*)ptr, (void*)_Ptr);
            }
        }
    }

    internal static unsafe uint GetMaxSize(std.AddressAllocatorBase* t)
    {
        // Returns the same limit the Allocate guard above uses, the largest count whose size in
        // 52-byte units fits in 32 bits.
        return 82595524u;
    }

    internal static unsafe std.AllocatorBase* SelectAllocator(std.AllocatorBase* t, std.AllocatorBase* result)
    {
        // Returns the caller's buffer unchanged; this allocator holds no state.
        return result;
    }

    internal static unsafe std.AllocatorBase* ConstructAllocatorBase(std.AllocatorBase* t)
    {
        return t;
    }

    /// <summary>
    /// Follows the same pattern as the other Allocate, with 24-byte elements. 178956970 * 24 =
    /// 4294967280 fits in 32 bits, whereas 178956971 * 24 = 4294967304 would wrap, so larger counts
    /// reach gjb and return null.
    /// </summary>
    internal static unsafe std.NodeRecord* Allocate(std.AllocatorBase* t, uint _Count)
    {
        void* memory = null;
        if (_Count != 0)
        {
            if (_Count <= 178956970)
            {
                memory = @new(_Count * 24);
            }
            if (memory == null)
            {
                gjb();
                return null;
            }
        }
        return (std.NodeRecord*)memory;
    }

    internal static unsafe void Deallocate(std.AllocatorBase* t, std.NodeRecord* _Ptr, uint _Count)
    {
        // The count is ignored, and only the pointer is passed to delete.
        delete(_Ptr);
    }
}
