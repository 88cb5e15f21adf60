internal partial class Module1
{
    /// <summary>
    /// Returns tag unchanged. The second argument only selects this overload and is never read; the
    /// other one-line methods here that return their first argument work the same way.
    /// </summary>
    internal unsafe static std.bidirectional_iterator_tag* bij(std.bidirectional_iterator_tag* tag, std.gs* unused) => tag;

    internal unsafe static std.gp* bil(std.gp* _Arg) => _Arg;

    internal unsafe static std.bidirectional_iterator_tag* bim(std.bidirectional_iterator_tag* tag, std.gp* unused) => tag;

    /// <summary>
    /// Always reports the two allocators as equal, whatever they point to.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal unsafe static bool bio(std.il* left, std.il* right) => true;

    /// <summary>
    /// Copies both 32-bit words of the 8-byte value at _V0 into _Ptr. A null _Ptr is skipped and
    /// nothing is written.
    /// </summary>
    internal unsafe static void bip(std.hz* allocator, std.hr* _Ptr, std.hr* _V0)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = *(int*)_V0;
                *(int*)((byte*)_Ptr + 4) = *(int*)((byte*)_V0 + 4);
            }

            // Set only after the copy finishes, so the finally block calls delete on the storage
            // only when the copy did not run to the end.
            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    internal unsafe static std.gp* biq(std.gp* _Arg) => _Arg;

    internal unsafe static std.gs* bir(std.gs* _Arg) => _Arg;

    internal unsafe static std.hy** bis(std.hy** _Arg) => _Arg;

    /// <summary>
    /// Copies one 4-byte slot. Pointers are handled as 32-bit values throughout this code, which is
    /// why element counts elsewhere divide byte distances by 4.
    /// </summary>
    internal unsafe static void bit(std.il* _Al, std.hy** _Ptr, std.hy** _V0)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = *(int*)_V0;
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    /// <summary>
    /// Empty body, so destroying a stored node pointer needs no work.
    /// </summary>
    internal unsafe static void biu(std.il* _Al, std.hy** _Ptr)
    {
    }

    /// <summary>
    /// Zero-initialises both 32-bit words of the 8-byte value when _Ptr is non-null.
    /// </summary>
    internal unsafe static void biv(std.il* _Al, std.hr* _Ptr)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = 0;
                *(int*)((byte*)_Ptr + 4) = 0;
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    /// <summary>
    /// Returns an empty scalar tag. bgc, which takes this tag, has an empty body, so a scalar range
    /// needs no per-element cleanup.
    /// </summary>
    internal unsafe static std._Scalar_ptr_iterator_tag biw(int* first, int* last)
    {
        return default(std._Scalar_ptr_iterator_tag);
    }

    internal unsafe static void bgc(int* _First, int* _Last, std.io* _Al, std._Scalar_ptr_iterator_tag __unnamed003)
    {
    }

    /// <summary>
    /// Same copy as bje, but with no cleanup path.
    /// </summary>
    internal unsafe static void bgh(std.hg* allocator, IOcfTimer** _Ptr, IOcfTimer** _Val)
    {
        if (_Ptr != null)
        {
            *(int*)_Ptr = *(int*)_Val;
        }
    }

    /// <summary>
    /// The iterator's first word is the element address it points at.
    /// </summary>
    internal unsafe static IOcfTimer** bix(std.gn* iterator) => (IOcfTimer**)*(int*)iterator;

    /// <summary>
    /// Calls bco on the list viewed as std.ih, then returns the same pointer.
    /// </summary>
    internal unsafe static std.gs* biy(std.gs* list)
    {
        bco(((std.ih*)(list)));
        return list;
    }

    internal unsafe static sbyte** biz(sbyte** _Arg) => _Arg;

    internal unsafe static std._Nonscalar_ptr_iterator_tag bja(std.gl* iterator, IOcfTimer*** pointer)
    {
        return default(std._Nonscalar_ptr_iterator_tag);
    }

    internal unsafe static std.random_access_iterator_tag* bjc(std.random_access_iterator_tag* tag, std.gm* unused) => tag;

    internal unsafe static void bje(std.hg* allocator, IOcfTimer** _Ptr, IOcfTimer** _V0)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = *(int*)_V0;
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    /// <summary>
    /// Always returns null.
    /// </summary>
    internal unsafe static int* bjf(IOcfTimer** unused)
    {
        return null;
    }

    /// <summary>
    /// Rotates [_First, _Last) left by shift = _Mid - _First slots, so the block [_Mid, _Last)
    /// moves to the front. It follows gcd(count, shift) swap cycles, with no extra buffer.
    /// </summary>
    internal unsafe static void bjg(IOcfTimer** _First, IOcfTimer** _Mid, IOcfTimer** _Last, int* __unnamed003, IOcfTimer** __unnamed004)
    {
        // Byte distances shifted right by 2 give counts of 4-byte slots.
        var  shift = (int)((nint)_Mid - (nint)_First >> 2);
        var  count = (int)((nint)_Last - (nint)_First >> 2);
        var  factor = count;
        var  divisor = shift;

        // Euclid's algorithm leaves factor = gcd(count, shift). For count 5 and shift 2 it
        // computes 5%2=1, then 2%1=0, and ends with factor 1. When shift is 0 the loop is skipped
        // and factor stays equal to count.
        if (shift != 0)
        {
            int remainder;

            do
            {
                remainder = factor % divisor;
                factor = divisor;
                divisor = remainder;
            }
            while (remainder != 0);
        }

        // factor equals count when shift is 0 or equals count, and then nothing moves. Otherwise
        // factor cycles run, starting at offsets factor down to 1, which covers every residue
        // class modulo the gcd once.
        if (factor < count && 0 < factor)
        {
            var  start = _First + factor;

            do
            {
                var  hole = start;
                var  next = start + shift;
                IOcfTimer** current;

                // A step of shift slots past start wraps to _First when it lands exactly on _Last.
                if (next != _Last)
                {
                    current = next;
                }
                else
                {
                    current = _First;
                }

                IOcfTimer** following;

                // Each pass swaps hole with the slot shift ahead, then moves hole there, until the
                // next step returns to start. For a,b,c,d,e with shift 2, start is index 1 and the
                // swaps go 1↔3, 3↔0, 0↔2, 2↔4; the next step wraps back to 1 and the result is
                // c,d,e,a,b.
                do
                {
                    var  temp = *hole;
                    *hole = *current;
                    *current = temp;
                    hole = current;
                    var  remaining = (int)((nint)_Last - (nint)current >> 2);

                    // remaining counts the slots from current to _Last. When shift is not below
                    // it, the step wraps to _First plus the overshoot; for example, index 3 of 5
                    // with shift 2 wraps to index 0.
                    if (shift < remaining)
                    {
                        following = current + shift;
                    }
                    else
                    {
                        following = _First + (shift - remaining);
                    }

                    current = following;
                }
                while (following != start);

                // The next cycle starts one slot lower and runs once per remaining gcd count.
                factor--;
                start--;
            }
            while (factor > 0);
        }
    }

    /// <summary>
    /// Advances the stored address by _Off 4-byte elements. A negative _Off moves it backwards.
    /// </summary>
    internal unsafe static void bji(std.gn* _Where, int _Off, std.random_access_iterator_tag __unnamed002) => *(int*)_Where = *(int*)_Where + (_Off << 2);

    /// <summary>
    /// Copies the range with memmove, so overlapping source and destination are allowed. Returns
    /// _Dest advanced past the copied bytes; an empty range copies 0 bytes and returns _Dest.
    /// </summary>
    internal unsafe static IOcfTimer** bjj(IOcfTimer** _First, IOcfTimer** _Last, IOcfTimer** _Dest, std.hj* __unnamed003, std._Scalar_ptr_iterator_tag __unnamed004)
    {
        var  byteCount = (uint)(int)(((nint)_Last - (nint)_First >> 2) * 4);
        return (IOcfTimer**)((byte*)memmove(_Dest, _First, byteCount) + (int)byteCount);
    }

    /// <summary>
    /// Writes *_Val into _Count consecutive slots and returns the slot after the last one written.
    /// A count of 0 writes nothing and returns _Dest unchanged.
    /// </summary>
    internal unsafe static IOcfTimer** bjk(IOcfTimer** _Dest, uint _Count, IOcfTimer** _Val)
    {
        if (0U < _Count)
        {
            do
            {
                (*_Dest) = ((*_Val));
                _Count--;
                _Dest++;
            }
            while (_Count != 0U);
        }

        return _Dest;
    }

    internal unsafe static void bjl(std.hg* allocator, IOcfTimer** _Ptr, IOcfTimer** _V0)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = *(int*)_V0;
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    internal unsafe static void bjm(std.hg* allocator, IOcfTimer** _Ptr)
    {
    }

    internal unsafe static IOcfTimer*** bjn(IOcfTimer*** _Arg) => _Arg;

    internal unsafe static IOcfTimer** bjo(IOcfTimer** _First, IOcfTimer** _Last, IOcfTimer** _Dest, std.hj* __unnamed003, IOcfTimer** __unnamed004, std._Scalar_ptr_iterator_tag __unnamed005)
    {
        var  byteCount = (uint)(int)(((nint)_Last - (nint)_First >> 2) * 4);
        return (IOcfTimer**)((byte*)memmove(_Dest, _First, byteCount) + (int)byteCount);
    }

    /// <summary>
    /// Copies both 32-bit words from a std.jc into a std.hr, with the same null skip and finally
    /// path as bip.
    /// </summary>
    internal unsafe static void bjp(std.hz* allocator, std.hr* _Ptr, std.jc* _V0)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = *(int*)_V0;
                *(int*)((byte*)_Ptr + 4) = *(int*)((byte*)_V0 + 4);
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    /// <summary>
    /// Passes the tree as std.gz to bkh, together with the address 16 bytes into _Rootnode viewed
    /// as a std.hr.
    /// </summary>
    internal unsafe static std.hy* bjq(std.hb* tree, std.hy* _Rootnode, std.gq __unnamed001, std.gr __unnamed002) => bkh(((std.gz*)(tree)), ((std.hr*)((byte*)_Rootnode + 16)));

    internal unsafe static std.hy** bjr(std.hy** _Arg) => _Arg;

    /// <summary>
    /// Forwards to bfr. bju forwards to bki the same way, and bjt just returns _Node.
    /// </summary>
    internal unsafe static std.hy* bjs(std.hb* tree, std._Nil __unnamed000, std.hr* _Val) => bfr(((std.gz*)(tree)), _Val);

    internal unsafe static std.hy* bjt(std.hb* tree, std.hy* _Node, std.hr* __unnamed001) => _Node;

    internal unsafe static std.hy* bju(std.hb* tree, std._Nil __unnamed000, std.hr* _Val) => bki(((std.gz*)(tree)), _Val);

    internal unsafe static void bjv(std.il* allocator, std.hr* _Ptr)
    {
    }

    internal unsafe static void bjw(std.il* _Al, std.hr* _Ptr, std.hr* _V0)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = *(int*)_V0;
                *(int*)((byte*)_Ptr + 4) = *(int*)((byte*)_V0 + 4);
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    internal unsafe static void bjx(std.il* allocator, std.hy** _Ptr, std.hy** _V0)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = *(int*)_V0;
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    internal unsafe static void bjy(std.il* allocator, std.hy** _Ptr)
    {
    }

    /// <summary>
    /// Same zero-initialisation as biv.
    /// </summary>
    internal unsafe static void bjz(std.il* allocator, std.hr* _Ptr)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = 0;
                *(int*)((byte*)_Ptr + 4) = 0;
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    /// <summary>
    /// Pre-increment: moves the iterator one 4-byte slot forward and returns the same iterator.
    /// </summary>
    internal unsafe static std.gl* bka(std.gl* iterator)
    {
        *(int*)iterator = *(int*)iterator + 4;
        return iterator;
    }

    /// <summary>
    /// Element distance between two iterators: addresses 32 and 16 give (32-16)&gt;&gt;2 = 4. bap
    /// computes the same.
    /// </summary>
    internal unsafe static int bav(std.gn* iterator, std.gl* _Right) => *(int*)iterator - *(int*)_Right >> 2;

    /// <summary>
    /// Zeroes both words of the pair and returns it.
    /// </summary>
    internal unsafe static std.hr* bkb(std.hr* pair)
    {
        *(int*)pair = 0;
        *(int*)((byte*)pair + 4) = 0;
        return pair;
    }

    internal unsafe static int bap(std.gl* iterator, std.gl* _Right) => *(int*)iterator - *(int*)_Right >> 2;

    /// <summary>
    /// Skips the rotation when either half is empty. The return value is where the old first
    /// element ends up: with 5 elements and _Mid two past _First it returns _First+3. If _First
    /// equals _Mid it returns _Last, and if _Mid equals _Last it returns _First.
    /// </summary>
    internal unsafe static IOcfTimer** bke(IOcfTimer** _First, IOcfTimer** _Mid, IOcfTimer** _Last)
    {
        if (_First != _Mid && _Mid != _Last)
        {
            bjg(_First, _Mid, _Last, null, null);
        }

        return (IOcfTimer**)(((nint)_Last - (nint)_Mid >> 2) * 4 + (nint)_First);
    }

    /// <summary>
    /// Exchanges the two pointed-to slots. bkp is the same.
    /// </summary>
    internal unsafe static void bkf(IOcfTimer** _Left, IOcfTimer** _Right)
    {
        var  temp = *_Left;
        *_Left = *_Right;
        *_Right = temp;
    }

    internal unsafe static void bkg(std.il* _Al, std.hr* _Ptr, std.jc* _V0)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = *(int*)_V0;
                *(int*)((byte*)_Ptr + 4) = *(int*)((byte*)_V0 + 4);
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    internal unsafe static void bkj(std.il* allocator, std.hr* _Ptr, std.hr* _V0)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = *(int*)_V0;
                *(int*)((byte*)_Ptr + 4) = *(int*)((byte*)_V0 + 4);
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    /// <summary>
    /// Forwards to bkw with a non-scalar tag, selecting its element-by-element overload.
    /// </summary>
    internal unsafe static IOcfTimer** bkl(std.gm _First, std.gm _Last, IOcfTimer** _Dest, std.hj* _Al)
    {
        var  category = default(std._Nonscalar_ptr_iterator_tag);
        return bkw(_First, _Last, _Dest, _Al, category);
    }

    internal unsafe static std.random_access_iterator_tag* bkm(std.random_access_iterator_tag* tag, IOcfTimer*** unused) => tag;

    internal unsafe static int bkn(IOcfTimer** _First, IOcfTimer** _Last) => (int)((nint)_Last - (nint)_First >> 2);

    internal unsafe static void bko(IOcfTimer*** _Where, int _Off) => *(int*)_Where = *(int*)_Where + (_Off << 2);

    internal unsafe static void bkp(IOcfTimer** _Left, IOcfTimer** _Right)
    {
        var  temp = *_Left;
        *_Left = *_Right;
        *_Right = temp;
    }

    internal unsafe static void bkq(std.il* allocator, std.hr* _Ptr, std.jc* _V0)
    {
        var  original = _Ptr;
        bool constructed = false;

        try
        {
            if (_Ptr != null)
            {
                *(int*)_Ptr = *(int*)_V0;
                *(int*)((byte*)_Ptr + 4) = *(int*)((byte*)_V0 + 4);
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete(original, _Ptr);
            }
        }
    }

    internal unsafe static std.hr* bkt(std.hr* pair, std.hr* _Right, void** __unnamed001)
    {
        *(int*)pair = *(int*)_Right;
        *(int*)((byte*)pair + 4) = *(int*)((byte*)_Right + 4);
        return pair;
    }

    internal unsafe static std._Nonscalar_ptr_iterator_tag bkv(std.gm* iterator, IOcfTimer*** pointer)
    {
        return default(std._Nonscalar_ptr_iterator_tag);
    }

    /// <summary>
    /// Adds the element distance from _First to _Last onto *_Off; for example, *_Off 3 plus a
    /// 4-slot range gives 7.
    /// </summary>
    internal unsafe static void bkx(IOcfTimer** _First, IOcfTimer** _Last, int* _Off, std.random_access_iterator_tag __unnamed003) => (*_Off) = ((int)((*_Off + ((nint)_Last - (nint)_First >> 2))));

    internal unsafe static void bky(IOcfTimer*** _Where, int _Off, std.random_access_iterator_tag __unnamed002) => *(int*)_Where = *(int*)_Where + (_Off << 2);

    internal unsafe static IOcfTimer** bkz(IOcfTimer** _Arg) => _Arg;

    /// <summary>
    /// Copies both words of _Right into pair and returns pair, like bkt.
    /// </summary>
    internal unsafe static std.hr* bla(std.hr* pair, std.jc* _Right, void** __unnamed001)
    {
        *(int*)pair = *(int*)_Right;
        *(int*)((byte*)pair + 4) = *(int*)((byte*)_Right + 4);
        return pair;
    }

    internal unsafe static int* bld(int* _Arg) => _Arg;

    /// <summary>
    /// Reads the element address held in the iterator's first word.
    /// </summary>
    internal unsafe static IOcfTimer** blf(std.gm* iterator) => (IOcfTimer**)*(int*)iterator;

    internal unsafe static std.gm* blg(std.gm* iterator)
    {
        *(int*)iterator = *(int*)iterator + 4;
        return iterator;
    }

    internal unsafe static std.gn* blh(std.gn* iterator)
    {
        *(int*)iterator = *(int*)iterator + 4;
        return iterator;
    }

    /// <summary>
    /// Returns target without reading or copying anything from source. The other target/source
    /// overloads do the same.
    /// </summary>
    internal unsafe static OcfHostInterfaceConstants* bln(OcfHostInterfaceConstants* target, OcfHostInterfaceConstants* source) => target;

    /// <summary>
    /// True once at least period ticks of bpm() have passed since startTime. With start 100 and
    /// period 50, a reading of 149 gives false and 150 gives true. In unchecked uint arithmetic the
    /// difference stays correct after the counter wraps past zero.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool bml(uint startTime, uint period) => (bpm() - startTime < period ? 0 : 1) != 0;

    /// <summary>
    /// The slot 4 bytes into the logger holds a GCHandle. bnk resolves it to the managed host,
    /// which receives the level and message unchanged.
    /// </summary>
    internal unsafe static void bnc(OcfLogger* logger, byte logLevel, std.bf* message) => bnk((jn*)((byte*)logger + 4)).OnLogMessage(logLevel, message);

    /// <summary>
    /// Allocates a normal GCHandle that keeps target reachable and stores its value in the first
    /// pointer slot of root. Each call allocates a new handle, and bni is the call that frees it.
    /// </summary>
    internal unsafe static jn* bnh(jn* root, Oca.HostInterface.Interfaces.OcfHostInterface target)
    {
        var  handle = (void*)((nint)(System.Runtime.InteropServices.GCHandle.Alloc(target)));
        (*(void**)root) = ((void*)handle);
        return root;
    }

    [System.Diagnostics.DebuggerStepThrough, System.Security.SecurityCritical]
    internal unsafe static void bni(jn* root)
    {
        // Frees the handle stored by bnh and nulls the slot. bnj and bnk need the slot filled
        // again by bnh before they are called.
        var  handlePointer = (nint)((*(void**)root));
        var  handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        (*(void**)root) = null;
    }

    [System.Security.SecurityCritical, System.Diagnostics.DebuggerStepThrough]
    internal unsafe static jn* bnj(jn* root, Oca.HostInterface.Interfaces.OcfHostInterface target)
    {
        // Retargets the existing handle in place instead of allocating a new one.
        var  handlePointer = (nint)((*(void**)root));
        var  handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = target;
        return root;
    }

    [System.Security.SecuritySafeCritical]
    internal unsafe static Oca.HostInterface.Interfaces.OcfHostInterface bnk(jn* root)
    {
        // Casts the handle's target back to the host interface. A handle whose target is null
        // yields null.
        var  handlePointer = (nint)((*(void**)root));
        var  handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Oca.HostInterface.Interfaces.OcfHostInterface)handle.Target;
    }

    /// <summary>
    /// 32-bit FNV-1a: each byte is XORed into the hash, which is then multiplied by 16777619. With
    /// a _Count of 0 the offset basis 2166136261 is returned as is.
    /// </summary>
    internal unsafe static uint bnt(byte* _First, uint _Count)
    {
        uint index;
        var  hash = (uint)(2166136261L);
        index = 0U;

        if (0U < _Count)
        {
            do
            {
                hash = (((*(_First + index)) ^ hash) * 16777619U);
                index++;
            }
            while (index < _Count);
        }

        return hash;
    }

    /// <summary>
    /// Always returns null.
    /// </summary>
    internal unsafe static std._Container_base0* bnu(std._Iterator_base0* iterator) => null;

    internal unsafe static OcfConfigurationHelper.IConfigurationChangedEventHandler* bnx(OcfConfigurationHelper.IConfigurationChangedEventHandler* target, OcfConfigurationHelper.IConfigurationChangedEventHandler* source) => target;

    internal unsafe static OcfConfigurationHelper.EventHandlerDelegate* bob(OcfConfigurationHelper.EventHandlerDelegate* target, OcfConfigurationHelper.EventHandlerDelegate* source) => target;

    /// <summary>
    /// Runs czc on handler, then frees its memory only when bit 0 of flags is set. The pointer is
    /// returned either way, so with flags 1 it no longer refers to live memory.
    /// </summary>
    internal unsafe static void* boc(OcfConfigurationHelper.EventHandlerDelegate* handler, uint flags)
    {
        czc(handler);

        if ((flags & 1U) != 0U)
        {
            delete((void*)(handler));
        }

        return (void*)(handler);
    }

    internal unsafe static OcfConfigurationHelper* boe(OcfConfigurationHelper* target, OcfConfigurationHelper* source) => target;

    /// <summary>
    /// The list's first word is the head node pointer and the second is the element count. Both are
    /// zeroed before the node from brv becomes the head.
    /// </summary>
    internal unsafe static void boh(std.kg* list)
    {
        *(int*)list = 0;
        *(int*)((byte*)list + 4) = 0;
        *(int*)list = (int)(brv(list, null, null));
    }

    /// <summary>
    /// Deletes only the node at the head pointer and does not walk any other nodes.
    /// </summary>
    internal unsafe static void boi(std.kh* list) => delete((void*)*(int*)list);

    internal unsafe static void bok(std.kh* list)
    {
        (*(int*)list) = 0;
        (*(int*)((byte*)list + 4)) = 0;
        (*(int*)list) = (int)(brv(((std.kg*)(list)), null, null));
    }

    /// <summary>
    /// Zeroes all three words of the storage.
    /// </summary>
    internal unsafe static void bon(std.kj* storage)
    {
        *(int*)storage = 0;
        *(int*)((byte*)storage + 4) = 0;
        *(int*)((byte*)storage + 8) = 0;
    }

    internal unsafe static std.kk* boo(std.kk* target, std.kk* source) => target;

    internal unsafe static std.kl* bop(std.kl* target, std.kl* source) => target;

    internal unsafe static void boq(std.kl* value)
    {
    }

    internal unsafe static std.km* bor(std.km* target, std.km* source) => target;

    internal unsafe static void bos(std.km* value)
    {
    }

    internal unsafe static std.kn* bot(std.kn* target, std.kn* source) => target;

    internal unsafe static void bou(std.kn* value)
    {
    }

    /// <summary>
    /// Returns the low 16 bits of the int 4 bytes into the set, so 65537 becomes 1.
    /// </summary>
    internal unsafe static ushort box(OcfSelectableSet* set) => (ushort)(*(int*)((byte*)set + 4));

    /// <summary>
    /// Both bpn overloads build an empty list the same way; the allocator argument is not read.
    /// </summary>
    internal unsafe static std.kq* bpn(std.kq* list)
    {
        *(int*)list = 0;
        *(int*)((byte*)list + 4) = 0;
        *(int*)list = (int)(brv(((std.kg*)(list)), null, null));
        return list;
    }

    internal unsafe static std.kq* bpn(std.kq* list, std.kr* _Al)
    {
        *(int*)list = 0;
        *(int*)((byte*)list + 4) = 0;
        *(int*)list = (int)(brv(((std.kg*)(list)), null, null));
        return list;
    }

    /// <summary>
    /// Self-assignment does nothing. Otherwise bqw runs on this list, then bpq swaps, so _Right
    /// ends up holding whatever this list held after bqw.
    /// </summary>
    internal unsafe static std.kq* bpp(std.kq* list, std.kq* _Right)
    {
        if (list != _Right)
        {
            bqw(list);
            bpq(list, _Right);
        }

        return list;
    }

    /// <summary>
    /// Exchanges the head pointers and counts of the two lists after cyq. No node is allocated or
    /// copied.
    /// </summary>
    internal unsafe static void bpq(std.kq* list, std.kq* _Right)
    {
        cyq(((std._Container_base0*)(list)), ((std._Container_base0*)(_Right)));
        uint size;
        var  head = (std.kv*)(*(int*)list);
        *(int*)list = *(int*)_Right;
        *(int*)_Right = (int)(head);
        size = (uint)(*(int*)((byte*)list + 4));
        *(int*)((byte*)list + 4) = *(int*)((byte*)_Right + 4);
        *(int*)((byte*)_Right + 4) = (int)(size);
    }

    /// <summary>
    /// The result's single word receives the list's head pointer. The other bqa, bqc and bqh
    /// overloads do the same for their types.
    /// </summary>
    internal unsafe static std.jy* bqa(std.kq* list, std.jy* result)
    {
        (*(int*)result) = *(int*)list;
        return result;
    }

    internal unsafe static std.jw* bqa(std.kq* list, std.jw* result)
    {
        (*(int*)result) = *(int*)list;
        return result;
    }

    internal unsafe static std.ks* bqc(std.kq* list, std.ks* result)
    {
        (*(int*)result) = *(int*)list;
        return result;
    }

    internal unsafe static std.jx* bqc(std.kq* list, std.jx* result)
    {
        (*(int*)result) = *(int*)list;
        return result;
    }

    internal unsafe static std.jw* bqh(std.kq* list, std.jw* result)
    {
        (*(int*)result) = *(int*)list;
        return result;
    }

    /// <summary>
    /// Reads the stored element count.
    /// </summary>
    internal unsafe static uint bql(std.kq* list) => (uint)(*(int*)((byte*)list + 4));

    /// <summary>
    /// Returns a fixed constant, whatever the list holds.
    /// </summary>
    internal unsafe static uint bqm(std.kq* list) => 357913941U;

    /// <summary>
    /// True exactly when the stored count is 0.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal unsafe static bool bqn(std.kq* list) => *(int*)((byte*)list + 4) == 0;

    internal unsafe static std.kr* bqo(std.kq* list, std.kr* result) => result;

    /// <summary>
    /// Same swap as bpq, but skipped when both pointers are the same list.
    /// </summary>
    internal unsafe static void bqx(std.kq* list, std.kq* _Right)
    {
        if (list != _Right)
        {
            cyq(((std._Container_base0*)(list)), ((std._Container_base0*)(_Right)));
            uint size;
            var  head = (std.kv*)(*(int*)list);
            *(int*)list = *(int*)_Right;
            *(int*)_Right = (int)(head);
            size = (uint)(*(int*)((byte*)list + 4));
            *(int*)((byte*)list + 4) = *(int*)((byte*)_Right + 4);
            *(int*)((byte*)_Right + 4) = (int)(size);
        }
    }

    /// <summary>
    /// dbz, dca and dcb forward their arguments unchanged to the matching bqy overload.
    /// </summary>
    internal unsafe static void dbz(std.kq* list, std.jw _Where, std.kq* _Right) => bqy(list, _Where, _Right);

    internal unsafe static void dca(std.kq* list, std.jw _Where, std.kq* _Right, std.jw _First) => bqy(list, _Where, _Right, _First);

    internal unsafe static void dcb(std.kq* list, std.jw _Where, std.kq* _Right, std.jw _First, std.jw _Last) => bqy(list, _Where, _Right, _First, _Last);

    /// <summary>
    /// Walks from the node after the head around to the head, which marks the end. Every node whose
    /// value at offset 8 equals the given pointer is unlinked, deleted and taken off the count, so
    /// all matches go, not just the first.
    /// </summary>
    internal unsafe static void bqz(std.kq* list, IOcfSelectable** _Val_arg)
    {
        var  value = (IOcfSelectable*)(*(int*)_Val_arg);
        var  head = (std.kv*)(*(int*)list);
        var  node = (std.kv*)(*(int*)head);

        if (node != head)
        {
            do
            {
                if ((IOcfSelectable*)(*(int*)((byte*)node + 8)) == value)
                {
                    var  previous = (std.kv*)(*(int*)((byte*)node + 4));
                    var  removed = node;
                    // The next link is read before the delete, so the walk continues from the node
                    // after the removed one.
                    node = (std.kv*)(*(int*)node);
                    *(int*)previous = (int)(node);
                    *(int*)((byte*)node + 4) = (int)(previous);
                    delete(removed);
                    *(int*)((byte*)list + 4) = *(int*)((byte*)list + 4) - 1;
                }
                else
                {
                    node = (std.kv*)(*(int*)node);
                }
            }
            while (node != head);
        }
    }

    /// <summary>
    /// Removes each node whose value equals that of the node before it, so 1,1,2,1 becomes 1,2,1.
    /// For an empty or one-element list, node is already the head and the loop is skipped.
    /// </summary>
    internal unsafe static void bra(std.kq* list)
    {
        var  head = (std.kv*)(*(int*)list);
        var  previous = (std.kv*)(*(int*)head);
        var  node = (std.kv*)(*(int*)previous);

        if (node != head)
        {
            do
            {
                // After a removal, previous stays put, so a run of any length collapses to one
                // node.
                if (*(int*)((byte*)previous + 8) == *(int*)((byte*)node + 8))
                {
                    var  removed = node;
                    node = (std.kv*)(*(int*)node);
                    *(int*)previous = (int)(node);
                    *(int*)((byte*)node + 4) = (int)(previous);
                    delete(removed);
                    *(int*)((byte*)list + 4) = *(int*)((byte*)list + 4) - 1;
                }
                else
                {
                    previous = node;
                    node = (std.kv*)(*(int*)node);
                }
            }
            while (node != head);
        }
    }

    internal unsafe static void dcc(std.kq* list, std.kq* _Right) => brb(list, _Right);

    /// <summary>
    /// Reverses the list by swapping next and prev on the head and then on every node; the count is
    /// unchanged. After the head's swap its next is the old last node and its prev the old first
    /// node.
    /// </summary>
    internal unsafe static void brd(std.kq* list)
    {
        var  head = (std.kv*)(*(int*)list);
        var  node = (std.kv*)(*(int*)head);
        *(int*)head = *(int*)((byte*)head + 4);
        *(int*)((byte*)head + 4) = (int)(node);

        if (node != head)
        {
            do
            {
                var  current = node;
                // The next link is saved before the swap overwrites it.
                node = (std.kv*)(*(int*)node);
                *(int*)current = *(int*)((byte*)current + 4);
                *(int*)((byte*)current + 4) = (int)(node);
            }
            while (node != head);
        }
    }

    internal unsafe static void bre(std.kq* list, std.jw _Where, std.kq* _Right, std.jw _First, std.jw _Last, uint _Count) => brf(list, _Where, _Right, _First, _Last, _Count);

    internal unsafe static void bri(std.kq* list) => bqw(list);

    /// <summary>
    /// Builds an empty list like boh; the allocator argument is not read.
    /// </summary>
    internal unsafe static std.kh* brl(std.kh* list, std.kr* _Al)
    {
        *(int*)list = 0;
        *(int*)((byte*)list + 4) = 0;
        (*(int*)list) = (int)(brv(((std.kg*)(list)), null, null));
        return list;
    }

    /// <summary>
    /// Deletes one node without unlinking it or changing the count. bru is the same.
    /// </summary>
    internal unsafe static void brn(std.kh* list, std.kv* _Pnode) => delete((void*)(_Pnode));

    internal unsafe static std.kr* bro(std.kr* allocator) => allocator;

    internal unsafe static std.kg* brp(std.kg* list, std.kr* allocator)
    {
        *(int*)list = 0;
        *(int*)((byte*)list + 4) = 0;
        *(int*)list = (int)(brv(list, null, null));
        return list;
    }

    internal unsafe static void brq(std.kg* list) => delete((void*)*(int*)list);

    internal unsafe static void brr(std.kg* list, std.kw* allocator)
    {
    }

    internal unsafe static void brs(std.kg* list, std.kg* other)
    {
    }

    /// <summary>
    /// Returns a new node from brv with null link arguments.
    /// </summary>
    internal unsafe static std.kv* brt(std.kg* list) => brv(list, null, null);

    internal unsafe static void bru(std.kg* list, std.kv* _Pnode) => delete((void*)(_Pnode));

    internal unsafe static std.kw* brw(std.kg* list, std.kw* result) => result;

    internal unsafe static std.kf* brx(std.kf* storage)
    {
        *(int*)storage = 0;
        *(int*)((byte*)storage + 4) = 0;
        return storage;
    }

    /// <summary>
    /// Node layout used by the list code: next link at offset 0 (this accessor), prev at 4 (brz),
    /// stored pointer at 8 (bsa).
    /// </summary>
    internal unsafe static std.kv** bry(std.kv* _Pnode) => ((std.kv**)(_Pnode));

    internal unsafe static std.kv** brz(std.kv* _Pnode) => (std.kv**)((byte*)_Pnode + 4);

    internal unsafe static IOcfSelectable** bsa(std.kv* _Pnode) => (IOcfSelectable**)((byte*)_Pnode + 8);

    /// <summary>
    /// The three words are the start, the end of used slots and the end of capacity, as bsl, bsm
    /// and bsh read them. All bsb overloads zero them first; the allocator arguments are never
    /// read.
    /// </summary>
    internal unsafe static std.ky* bsb(std.ky* vector)
    {
        *(int*)vector = 0;
        *(int*)((byte*)vector + 4) = 0;
        *(int*)((byte*)vector + 8) = 0;
        return vector;
    }

    internal unsafe static std.ky* bsb(std.ky* vector, std.kz* _Al)
    {
        *(int*)vector = 0;
        *(int*)((byte*)vector + 4) = 0;
        *(int*)((byte*)vector + 8) = 0;
        return vector;
    }

    /// <summary>
    /// After zeroing, bsy sizes the vector for _Count elements; the overloads with _Val use bsc
    /// instead.
    /// </summary>
    internal unsafe static std.ky* bsb(std.ky* vector, uint _Count)
    {
        *(int*)vector = 0;
        *(int*)((byte*)vector + 4) = 0;
        *(int*)((byte*)vector + 8) = 0;
        bsy(vector, _Count);
        return vector;
    }

    internal unsafe static std.ky* bsb(std.ky* vector, uint _Count, std.jx* _Val)
    {
        *(int*)vector = 0;
        *(int*)((byte*)vector + 4) = 0;
        *(int*)((byte*)vector + 8) = 0;
        bsc(vector, _Count, _Val);
        return vector;
    }

    internal unsafe static std.ky* bsb(std.ky* vector, uint _Count, std.jx* _Val, std.kz* _Al)
    {
        *(int*)vector = 0;
        *(int*)((byte*)vector + 4) = 0;
        *(int*)((byte*)vector + 8) = 0;
        bsc(vector, _Count, _Val);
        return vector;
    }

    /// <summary>
    /// Move-constructs: starts empty and then takes _Right's buffer through bse.
    /// </summary>
    internal unsafe static std.ky* dcd(std.ky* vector, std.ky* _Right)
    {
        *(int*)vector = 0;
        *(int*)((byte*)vector + 4) = 0;
        *(int*)((byte*)vector + 8) = 0;
        bse(vector, _Right);
        return vector;
    }

    /// <summary>
    /// After cyq, takes all three words from _Right and zeroes them, so _Right is left empty and
    /// the buffer is held by one vector only.
    /// </summary>
    internal unsafe static void bse(std.ky* vector, std.ky* _Right)
    {
        cyq(((std._Container_base0*)(vector)), ((std._Container_base0*)(_Right)));
        (*(int*)vector) = (int)((*(int*)_Right));
        (*(int*)((byte*)vector + 4)) = *(int*)((byte*)_Right + 4);
        (*(int*)((byte*)vector + 8)) = *(int*)((byte*)_Right + 8);
        (*(int*)_Right) = 0;
        (*(int*)((byte*)_Right + 4)) = 0;
        (*(int*)((byte*)_Right + 8)) = 0;
    }

    /// <summary>
    /// Forwards to cao and returns the same result pointer.
    /// </summary>
    internal unsafe static std.kc* bsg(std.ky* vector, std.kc* result, std.ka _Where, std.jx* _Val)
    {
        cao(vector, result, _Where, _Val);
        return result;
    }

    /// <summary>
    /// Grows through btt when the used end has reached the capacity end, then zeroes the new slot
    /// and advances the used end by 4 bytes, one element.
    /// </summary>
    internal unsafe static void bsh(std.ky* vector)
    {
        if (*(int*)((byte*)vector + 4) == *(int*)((byte*)vector + 8))
        {
            btt(vector, 1U);
        }

        var  element = (std.jx*)(*(int*)((byte*)vector + 4));
        var  original = element;
        bool constructed = false;

        try
        {
            if (element != null)
            {
                (*(int*)element) = 0;
            }

            constructed = true;
        }
        finally
        {
            if (!constructed)
            {
                delete((void*)(original), (void*)(element));
            }
        }

        *(int*)((byte*)vector + 4) = *(int*)((byte*)vector + 4) + 4;
    }

    internal unsafe static void bsj(std.ky* vector) => btu(vector);

    /// <summary>
    /// Capacity in elements: start 1000 and capacity end 1016 give 4.
    /// </summary>
    internal unsafe static uint bsl(std.ky* vector) => (uint)(*(int*)((byte*)vector + 8) - *(int*)vector >> 2);

    /// <summary>
    /// Spare slots, counted from the used end to the capacity end.
    /// </summary>
    internal unsafe static uint bsm(std.ky* vector) => (uint)(*(int*)((byte*)vector + 8) - *(int*)((byte*)vector + 4) >> 2);
}
