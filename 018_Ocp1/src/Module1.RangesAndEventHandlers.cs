/*
 * These helpers work on raw ranges and slots of 32-bit memory: pointers are read and stored as
 * 4-byte ints, and elements are 4, 8, 24 or 200 bytes depending on the pointee type. Copy, fill,
 * construct, swap, advance, count and compare routines work with start/end pointers and with
 * iterator structs whose first int holds the current address. brz and bsn step through elements in
 * cycles around a split point, and btd, btl, btp and btt call into those cycle walks. The last
 * group bridges native event callbacks to a managed Ocp1NetworkEventHandler through a GCHandle
 * value kept in an mm slot. That slot must be filled by byf before byi, byh or any callback reads
 * it, and byg frees and zeroes it.
 */
using Oca.Ocp1;
using Oca.Ocp1.Events;
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security;

internal partial class Module1
{
    /// <summary>
    /// Copies the pointer slots of [_First, _Last) to _Dest with memmove, so source and destination
    /// may overlap. The result is _Dest advanced by the same byte length, one past the last slot
    /// written. The byte count is the element count (byte distance shifted right by 2) times 4; for
    /// example, three pointers give 12 bytes and a result of _Dest + 12. The trailing parameters
    /// are not read.
    /// </summary>
    internal unsafe static OcaMessageGeneral** bqo(OcaMessageGeneral** _First, OcaMessageGeneral** _Last, OcaMessageGeneral** _Dest, std.iw* __unnamed003, std._Scalar_ptr_iterator_tag __unnamed004)
    {
        return (OcaMessageGeneral**)((byte*)memmove(_Dest, _First, (uint)((int)((byte*)_Last - (byte*)_First >> 2) * 4)) + (int)((byte*)_Last - (byte*)_First));
    }

    /// <summary>
    /// Writes the pointer held at _Val into _Count consecutive 4-byte slots starting at _Dest and
    /// returns the slot after the last one written. A count of zero writes nothing and returns
    /// _Dest unchanged.
    /// </summary>
    internal unsafe static OcaMessageGeneral** bqp(OcaMessageGeneral** _Dest, uint _Count, OcaMessageGeneral** _Val)
    {
        while (0U < _Count)
        {
            *(int*)_Dest = (int)(*(int*)_Val);
            _Count -= 1U;
            _Dest = (OcaMessageGeneral**)((byte*)_Dest + 4);
        }
        return _Dest;
    }

    /// <summary>
    /// Stores the pointer held at _V0 into slot _Ptr, and a null _Ptr is skipped. The flag becomes
    /// true only after the step finishes, so the finally block calls delete with the slot only when
    /// the step was left by an exception. The construct helpers below use the same pattern.
    /// </summary>
    internal unsafe static void bqq(std.it* t, OcaMessageGeneral** _Ptr, OcaMessageGeneral** _V0)
    {
        OcaMessageGeneral** _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                *(int*)_Ptr = (int)(*(int*)_V0);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    internal unsafe static void bqr(std.it* t, OcaMessageGeneral** _Ptr)
    {
    }

    internal unsafe static OcaMessageGeneral*** bqs(OcaMessageGeneral*** _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Same memmove copy and return value as bqo; the extra pointer and tag parameters are not
    /// read.
    /// </summary>
    internal unsafe static OcaMessageGeneral** bqt(OcaMessageGeneral** _First, OcaMessageGeneral** _Last, OcaMessageGeneral** _Dest, std.iw* __unnamed003, OcaMessageGeneral** __unnamed004, std._Scalar_ptr_iterator_tag __unnamed005)
    {
        return (OcaMessageGeneral**)((byte*)memmove(_Dest, _First, (uint)((int)((byte*)_Last - (byte*)_First >> 2) * 4)) + (int)((byte*)_Last - (byte*)_First));
    }

    /// <summary>
    /// Copies a 16-bit field at offset 0 and a 32-bit field at offset 4 from the std.lz value into
    /// the std.ja slot, and bytes 2 and 3 are left as they were. Null handling and the exception
    /// path match bqq.
    /// </summary>
    internal unsafe static void bqu(std.ji* t, std.ja* _Ptr, std.lz* _V0)
    {
        std.ja* _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                *(short*)_Ptr = (short)(*(short*)_V0);
                *(int*)((byte*)_Ptr + 4) = *(int*)((byte*)_V0 + 4);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    /// <summary>
    /// Hands btg the address 16 bytes into the root node, typed as std.ja*, together with t viewed
    /// as std.ia*. The two tag parameters are not read.
    /// </summary>
    internal unsafe static std.jh* bqv(std.ic* t, std.jh* _Rootnode, std.hb __unnamed001, std.hc __unnamed002)
    {
        return btg((std.ia*)t, (std.ja*)((byte*)_Rootnode + 16));
    }

    internal unsafe static std.jh** bqw(std.jh** _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Forwards _Val to bgd with t viewed as std.ia*; the _Nil argument is not read. bqz does the
    /// same with bth.
    /// </summary>
    internal unsafe static std.jh* bqx(std.ic* t, std._Nil __unnamed000, std.ja* _Val)
    {
        return bgd((std.ia*)t, _Val);
    }

    /// <summary>
    /// Returns the given node unchanged and ignores the value argument.
    /// </summary>
    internal unsafe static std.jh* bqy(std.ic* t, std.jh* _Node, std.ja* __unnamed001)
    {
        return _Node;
    }

    internal unsafe static std.jh* bqz(std.ic* t, std._Nil __unnamed000, std.ja* _Val)
    {
        return bth((std.ia*)t, _Val);
    }

    internal unsafe static void bra(std.ku* t, std.ja* _Ptr)
    {
    }

    /// <summary>
    /// Same two-field copy as bqu, but the source is typed std.ja.
    /// </summary>
    internal unsafe static void brb(std.ku* _Al, std.ja* _Ptr, std.ja* _V0)
    {
        std.ja* _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                *(short*)_Ptr = (short)(*(short*)_V0);
                *(int*)((byte*)_Ptr + 4) = *(int*)((byte*)_V0 + 4);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    /// <summary>
    /// Stores the node pointer held at _V0 into slot _Ptr, with the same null skip and exception
    /// path as bqq.
    /// </summary>
    internal unsafe static void brc(std.ku* t, std.jh** _Ptr, std.jh** _V0)
    {
        std.jh** _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                *(int*)_Ptr = (int)(*(int*)_V0);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    internal unsafe static void brd(std.ku* t, std.jh** _Ptr)
    {
    }

    /// <summary>
    /// Sets both fields of a std.ja slot to zero instead of copying them. A null slot is skipped,
    /// and delete runs only on the exception path.
    /// </summary>
    internal unsafe static void bre(std.ku* t, std.ja* _Ptr)
    {
        std.ja* _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                *(short*)_Ptr = 0;
                *(int*)((byte*)_Ptr + 4) = 0;
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    /// <summary>
    /// Returns an empty tag value and reads neither argument. Only the return type carries meaning;
    /// brt, bsh, buy, bvi, bvo and bvt follow the same shape.
    /// </summary>
    internal unsafe static std._Nonscalar_ptr_iterator_tag brf(std.hf* A_0, OcaMessageSessionID** A_1)
    {
        std._Nonscalar_ptr_iterator_tag result = default(std._Nonscalar_ptr_iterator_tag);
        return result;
    }

    internal unsafe static std.random_access_iterator_tag* brh(std.random_access_iterator_tag* t, std.hg* A_0)
    {
        return t;
    }

    /// <summary>
    /// Returns null whatever the argument is, as bry and bsm also do.
    /// </summary>
    internal unsafe static int* brk(OcaMessageSessionID* A_0)
    {
        return null;
    }

    /// <summary>
    /// Moves the iterator by _Off elements of 8 bytes by changing the address in its first int. A
    /// negative _Off moves it back; for example, -2 subtracts 16 bytes.
    /// </summary>
    internal unsafe static void brn(std.hh* _Where, int _Off, std.random_access_iterator_tag __unnamed002)
    {
        *(int*)_Where += _Off << 3;
    }

    internal unsafe static void brq(std.jk* t, OcaMessageSessionID* _Ptr)
    {
    }

    internal unsafe static OcaMessageSessionID** brr(OcaMessageSessionID** _Arg)
    {
        return _Arg;
    }

    internal unsafe static std._Nonscalar_ptr_iterator_tag brt(std.hi* A_0, std.bh** A_1)
    {
        std._Nonscalar_ptr_iterator_tag result = default(std._Nonscalar_ptr_iterator_tag);
        return result;
    }

    internal unsafe static std.random_access_iterator_tag* brv(std.random_access_iterator_tag* t, std.hj* A_0)
    {
        return t;
    }

    /// <summary>
    /// Builds the std.bh at _Ptr from _V0 through bzd. If bzd throws, the flag is still false and
    /// the finally block calls delete with the slot.
    /// </summary>
    internal unsafe static void brx(std.jr* t, std.bh* _Ptr, std.bh* _V0)
    {
        std.bh* _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                bzd(_Ptr, _V0);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    internal unsafe static int* bry(std.bh* A_0)
    {
        return null;
    }

    /// <summary>
    /// Walks the 24-byte elements of [_First, _Last) in cycles whose steps are (_Mid - _First)
    /// elements long, wrapping around at _Last, and hands each consecutive pair in a cycle to cea.
    /// The pointer and value parameters at the end are not read.
    /// </summary>
    internal unsafe static void brz(std.bh* _First, std.bh* _Mid, std.bh* _Last, int* __unnamed003, std.bh* __unnamed004)
    {
        int count = (int)((byte*)_Last - (byte*)_First) / 24;
        int shift = (int)((byte*)_Mid - (byte*)_First) / 24;
        int num = count;
        int num2 = shift;
        int num3;
        int num4;
        // Euclid's algorithm leaves num equal to gcd(count, shift). For count 6 and shift 2: (6,2)
        // goes to (2,0), so num is 2. For count 5 and shift 2: (5,2), (2,1), (1,0), so num is 1
        // and a single cycle covers all five elements.
        while ((num3 = num2) != 0)
        {
            num4 = num % num3;
            num = num3;
            num2 = num4;
        }
        // A shift of 0 makes the gcd equal to count, so nothing is done. btp calls this only with
        // a shift between 1 and count - 1.
        if (num < count)
        {
            if (0 < num)
            {
                int num5 = shift * 24;
                // Cycles start at indices gcd, gcd-1, ..., 1. These indices are distinct modulo
                // gcd, so together the cycles cover each position once, and each cycle has
                // count/gcd positions. With count 6 and shift 2, the pairs are (2,4), (4,0), then
                // (1,3), (3,5).
                std.bh* ptr = (std.bh*)((byte*)_First + num * 24);
                do
                {
                    std.bh* ptr2 = ptr;
                    // The first partner is shift elements ahead, or _First when that step lands
                    // exactly on _Last.
                    std.bh* ptr3 = ((byte*)ptr + num5 == (byte*)_Last) ? _First : (std.bh*)((byte*)ptr + num5);
                    while (true)
                    {
                        cea(ptr2, ptr3);
                        ptr2 = ptr3;
                        // num6 counts the elements from ptr3 up to _Last. When shift is smaller,
                        // the next position is shift ahead; otherwise it wraps to _First + (shift
                        // - num6). With count 6, shift 2 and ptr3 at index 4, num6 is 2, so the
                        // next position is index 0.
                        int num6 = (int)((byte*)_Last - (byte*)ptr3) / 24;
                        std.bh* ptr4;
                        if (shift < num6)
                        {
                            ptr4 = (std.bh*)((byte*)ptr3 + num5);
                        }
                        else
                        {
                            ptr4 = (std.bh*)((byte*)_First + (shift - num6) * 24);
                        }
                        ptr3 = ptr4;
                        // The cycle closes when stepping comes back to its start, and the start is
                        // not paired again.
                        if (ptr4 == ptr)
                        {
                            break;
                        }
                    }
                    // Moves to the next cycle start, one element lower.
                    num--;
                    ptr = (std.bh*)((byte*)ptr - 24);
                }
                while (num > 0);
            }
        }
    }

    /// <summary>
    /// Advances the iterator by _Off elements of 24 bytes, in either direction.
    /// </summary>
    internal unsafe static void bsb(std.hk* _Where, int _Off, std.random_access_iterator_tag __unnamed002)
    {
        *(int*)_Where += _Off * 24;
    }

    /// <summary>
    /// Same guarded construction as brx, but builds through cio.
    /// </summary>
    internal unsafe static void bsd(std.jr* t, std.bh* _Ptr, std.bh* _V0)
    {
        std.bh* _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                cio(_Ptr, _V0);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    /// <summary>
    /// Calls bze on the element without a null check, so _Ptr must point to a live std.bh.
    /// </summary>
    internal unsafe static void bse(std.jr* t, std.bh* _Ptr)
    {
        bze(_Ptr);
    }

    internal unsafe static std.bh** bsf(std.bh** _Arg)
    {
        return _Arg;
    }

    internal unsafe static std._Nonscalar_ptr_iterator_tag bsh(std.hl* A_0, Ocp1NetworkSystemInterfaceID** A_1)
    {
        std._Nonscalar_ptr_iterator_tag result = default(std._Nonscalar_ptr_iterator_tag);
        return result;
    }

    internal unsafe static std.random_access_iterator_tag* bsj(std.random_access_iterator_tag* t, std.hm* A_0)
    {
        return t;
    }

    /// <summary>
    /// Builds the 200-byte element at _Ptr from _V0 through ceh, with the same null skip and
    /// exception path; bsr is identical.
    /// </summary>
    internal unsafe static void bsl(std.jy* t, Ocp1NetworkSystemInterfaceID* _Ptr, Ocp1NetworkSystemInterfaceID* _V0)
    {
        Ocp1NetworkSystemInterfaceID* _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                ceh(_Ptr, _V0);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    internal unsafe static int* bsm(Ocp1NetworkSystemInterfaceID* A_0)
    {
        return null;
    }

    /// <summary>
    /// Same cycle walk as brz over 200-byte elements, with buw as the pairwise step. The gcd and
    /// wraparound traces given for brz apply here with 200 in place of 24.
    /// </summary>
    internal unsafe static void bsn(Ocp1NetworkSystemInterfaceID* _First, Ocp1NetworkSystemInterfaceID* _Mid, Ocp1NetworkSystemInterfaceID* _Last, int* __unnamed003, Ocp1NetworkSystemInterfaceID* __unnamed004)
    {
        int count = (int)((byte*)_Last - (byte*)_First) / 200;
        int shift = (int)((byte*)_Mid - (byte*)_First) / 200;
        int num = count;
        int num2 = shift;
        int num3;
        int num4;
        while ((num3 = num2) != 0)
        {
            num4 = num % num3;
            num = num3;
            num2 = num4;
        }
        if (num < count)
        {
            if (0 < num)
            {
                int num5 = shift * 200;
                Ocp1NetworkSystemInterfaceID* ptr = (Ocp1NetworkSystemInterfaceID*)((byte*)_First + num * 200);
                do
                {
                    Ocp1NetworkSystemInterfaceID* ptr2 = ptr;
                    Ocp1NetworkSystemInterfaceID* ptr3 = ((byte*)ptr + num5 == (byte*)_Last) ? _First : (Ocp1NetworkSystemInterfaceID*)((byte*)ptr + num5);
                    while (true)
                    {
                        buw(ptr2, ptr3);
                        ptr2 = ptr3;
                        int num6 = (int)((byte*)_Last - (byte*)ptr3) / 200;
                        Ocp1NetworkSystemInterfaceID* ptr4;
                        if (shift < num6)
                        {
                            ptr4 = (Ocp1NetworkSystemInterfaceID*)((byte*)ptr3 + num5);
                        }
                        else
                        {
                            ptr4 = (Ocp1NetworkSystemInterfaceID*)((byte*)_First + (shift - num6) * 200);
                        }
                        ptr3 = ptr4;
                        if (ptr4 == ptr)
                        {
                            break;
                        }
                    }
                    num--;
                    ptr = (Ocp1NetworkSystemInterfaceID*)((byte*)ptr - 200);
                }
                while (num > 0);
            }
        }
    }

    /// <summary>
    /// Advances the iterator by _Off elements of 200 bytes.
    /// </summary>
    internal unsafe static void bsp(std.hn* _Where, int _Off, std.random_access_iterator_tag __unnamed002)
    {
        *(int*)_Where += _Off * 200;
    }

    internal unsafe static void bsr(std.jy* t, Ocp1NetworkSystemInterfaceID* _Ptr, Ocp1NetworkSystemInterfaceID* _V0)
    {
        Ocp1NetworkSystemInterfaceID* _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                ceh(_Ptr, _V0);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    internal unsafe static Ocp1NetworkSystemInterfaceID** bst(Ocp1NetworkSystemInterfaceID** _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Returns true when every element of [_First1, _Last1) matches, according to ceg, the element
    /// at the same index after _First2, with both viewed as OcaNetworkSystemInterfaceID. It returns
    /// false at the first mismatch. An empty first range gives true without reading _First2. The
    /// bool is marshaled as one byte.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool bsv(Ocp1NetworkSystemInterfaceID* _First1, Ocp1NetworkSystemInterfaceID* _Last1, Ocp1NetworkSystemInterfaceID* _First2)
    {
        if ((byte*)_First1 != (byte*)_Last1)
        {
            // The byte distance between the two ranges never changes, so only _First1 advances and
            // each partner is found by adding num.
            int num = (int)((byte*)_First2 - (byte*)_First1);
            do
            {
                if (!ceg((OcaNetworkSystemInterfaceID*)_First1, (OcaNetworkSystemInterfaceID*)((byte*)_First1 + num)))
                {
                    return false;
                }
                _First1 = (Ocp1NetworkSystemInterfaceID*)((byte*)_First1 + 200);
            }
            while ((byte*)_First1 != (byte*)_Last1);
        }
        return true;
    }

    /// <summary>
    /// Runs bze on t, then passes t to delete only when bit 0 of A_0 is set. The same pointer is
    /// returned in both cases.
    /// </summary>
    internal unsafe static void* bsw(std.bh* t, uint A_0)
    {
        bze(t);
        if ((A_0 & 1U) != 0U)
        {
            delete(t);
        }
        return t;
    }

    /// <summary>
    /// Pre-increments an iterator over 4-byte elements and returns the same iterator; bsz and bta
    /// do this for 8 and 24 bytes.
    /// </summary>
    internal unsafe static std.gw* bsx(std.gw* t)
    {
        *(int*)t += 4;
        return t;
    }

    /// <summary>
    /// Element distance between two iterators over 4-byte slots; for example, a 12-byte difference
    /// gives 3. The 24- and 200-byte versions below divide instead of shifting.
    /// </summary>
    internal unsafe static int azg(std.gy* t, std.gw* _Right)
    {
        return *(int*)t - *(int*)_Right >> 2;
    }

    /// <summary>
    /// Zeroes the 16-bit field at offset 0 and the 32-bit field at offset 4, then returns t.
    /// </summary>
    internal unsafe static std.ja* bsy(std.ja* t)
    {
        *(short*)t = 0;
        *(int*)((byte*)t + 4) = 0;
        return t;
    }

    internal unsafe static std.hf* bsz(std.hf* t)
    {
        *(int*)t += 8;
        return t;
    }

    internal unsafe static int bac(std.hh* t, std.hf* _Right)
    {
        return *(int*)t - *(int*)_Right >> 3;
    }

    internal unsafe static std.hi* bta(std.hi* t)
    {
        *(int*)t += 24;
        return t;
    }

    internal unsafe static int ban(std.hk* t, std.hi* _Right)
    {
        return (*(int*)t - *(int*)_Right) / 24;
    }

    internal unsafe static int baz(std.hn* t, std.hl* _Right)
    {
        return (*(int*)t - *(int*)_Right) / 200;
    }

    internal unsafe static int aza(std.gw* t, std.gw* _Right)
    {
        return *(int*)t - *(int*)_Right >> 2;
    }

    internal unsafe static int azw(std.hf* t, std.hf* _Right)
    {
        return *(int*)t - *(int*)_Right >> 3;
    }

    internal unsafe static int bah(std.hi* t, std.hi* _Right)
    {
        return (*(int*)t - *(int*)_Right) / 24;
    }

    internal unsafe static int bat(std.hl* t, std.hl* _Right)
    {
        return (*(int*)t - *(int*)_Right) / 200;
    }

    /// <summary>
    /// When both halves are non-empty, passes the range split at _Mid to bql. The result is _First
    /// plus the number of elements in [_Mid, _Last); for example, six pointers with _Mid at index 2
    /// give _First + 4. If _First equals _Mid the result is _Last, and if _Mid equals _Last it is
    /// _First.
    /// </summary>
    internal unsafe static OcaMessageGeneral** btd(OcaMessageGeneral** _First, OcaMessageGeneral** _Mid, OcaMessageGeneral** _Last)
    {
        if ((byte*)_First != (byte*)_Mid && (byte*)_Mid != (byte*)_Last)
        {
            bql(_First, _Mid, _Last, null, null);
        }
        return (OcaMessageGeneral**)(((byte*)_Last - (byte*)_Mid >> 2) * 4 + (byte*)_First);
    }

    /// <summary>
    /// Exchanges two pointer slots through a temporary, reading and writing each as a 32-bit int;
    /// bua is identical.
    /// </summary>
    internal unsafe static void bte(OcaMessageGeneral** _Left, OcaMessageGeneral** _Right)
    {
        OcaMessageGeneral* ptr = (OcaMessageGeneral*)(*(int*)_Left);
        *(int*)_Left = (int)(*(int*)_Right);
        *(int*)_Right = (int)ptr;
    }

    internal unsafe static void btf(std.ku* _Al, std.ja* _Ptr, std.lz* _V0)
    {
        std.ja* _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                *(short*)_Ptr = (short)(*(short*)_V0);
                *(int*)((byte*)_Ptr + 4) = *(int*)((byte*)_V0 + 4);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    internal unsafe static void bti(std.ku* t, std.ja* _Ptr, std.ja* _V0)
    {
        std.ja* _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                *(short*)_Ptr = (short)(*(short*)_V0);
                *(int*)((byte*)_Ptr + 4) = *(int*)((byte*)_V0 + 4);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    /// <summary>
    /// Same guard and result formula as btd for 8-byte elements, with brl doing the work.
    /// </summary>
    internal unsafe static OcaMessageSessionID* btl(OcaMessageSessionID* _First, OcaMessageSessionID* _Mid, OcaMessageSessionID* _Last)
    {
        if ((byte*)_First != (byte*)_Mid && (byte*)_Mid != (byte*)_Last)
        {
            brl(_First, _Mid, _Last, null, null);
        }
        return (OcaMessageSessionID*)(((byte*)_Last - (byte*)_Mid >> 3) * 8 + (byte*)_First);
    }

    /// <summary>
    /// Same guard and result formula for 24-byte elements, with brz doing the work; for example, 5
    /// elements with _Mid at index 3 give _First + 2 elements.
    /// </summary>
    internal unsafe static std.bh* btp(std.bh* _First, std.bh* _Mid, std.bh* _Last)
    {
        if ((byte*)_First != (byte*)_Mid && (byte*)_Mid != (byte*)_Last)
        {
            brz(_First, _Mid, _Last, null, null);
        }
        return (std.bh*)(((byte*)_Last - (byte*)_Mid) / 24 * 24 + (byte*)_First);
    }

    /// <summary>
    /// Hands the pair to cea, the same step brz uses inside its cycles; buq does the same.
    /// </summary>
    internal unsafe static void btq(std.bh* _Left, std.bh* _Right)
    {
        cea(_Left, _Right);
    }

    /// <summary>
    /// Same guard and result formula for 200-byte elements, with bsn doing the work.
    /// </summary>
    internal unsafe static Ocp1NetworkSystemInterfaceID* btt(Ocp1NetworkSystemInterfaceID* _First, Ocp1NetworkSystemInterfaceID* _Mid, Ocp1NetworkSystemInterfaceID* _Last)
    {
        if ((byte*)_First != (byte*)_Mid && (byte*)_Mid != (byte*)_Last)
        {
            bsn(_First, _Mid, _Last, null, null);
        }
        return (Ocp1NetworkSystemInterfaceID*)(((byte*)_Last - (byte*)_Mid) / 200 * 200 + (byte*)_First);
    }

    internal unsafe static void btu(Ocp1NetworkSystemInterfaceID* _Left, Ocp1NetworkSystemInterfaceID* _Right)
    {
        buw(_Left, _Right);
    }

    /// <summary>
    /// Passes the arguments and a fresh empty tag to buz and returns its result; bug, bum and bus
    /// follow the same shape with bvj, bvp and bvu.
    /// </summary>
    internal unsafe static OcaMessageGeneral** btw(std.gx _First, std.gx _Last, OcaMessageGeneral** _Dest, std.iw* _Al)
    {
        std._Nonscalar_ptr_iterator_tag nonscalar_ptr_iterator_tag = default(std._Nonscalar_ptr_iterator_tag);
        std._Nonscalar_ptr_iterator_tag nonscalar_ptr_iterator_tag2 = nonscalar_ptr_iterator_tag;
        return buz(_First, _Last, _Dest, _Al, nonscalar_ptr_iterator_tag2);
    }

    internal unsafe static std.random_access_iterator_tag* btx(std.random_access_iterator_tag* t, OcaMessageGeneral*** A_0)
    {
        return t;
    }

    /// <summary>
    /// Number of 4-byte pointer slots between the two pointers.
    /// </summary>
    internal unsafe static int bty(OcaMessageGeneral** _First, OcaMessageGeneral** _Last)
    {
        return (int)((byte*)_Last - (byte*)_First >> 2);
    }

    /// <summary>
    /// Moves the pointer stored at _Where by _Off pointer-sized slots.
    /// </summary>
    internal unsafe static void btz(OcaMessageGeneral*** _Where, int _Off)
    {
        *(int*)_Where += _Off << 2;
    }

    internal unsafe static void bua(OcaMessageGeneral** _Left, OcaMessageGeneral** _Right)
    {
        OcaMessageGeneral* ptr = (OcaMessageGeneral*)(*(int*)_Left);
        *(int*)_Left = (int)(*(int*)_Right);
        *(int*)_Right = (int)ptr;
    }

    internal unsafe static void bub(std.ku* t, std.ja* _Ptr, std.lz* _V0)
    {
        std.ja* _Ptr2 = _Ptr;
        bool flag = false;
        try
        {
            if (_Ptr == null)
            {
                flag = true;
            }
            else
            {
                *(short*)_Ptr = (short)(*(short*)_V0);
                *(int*)((byte*)_Ptr + 4) = *(int*)((byte*)_V0 + 4);
                flag = true;
            }
        }
        finally
        {
            if (!flag)
            {
                delete(_Ptr2, _Ptr);
            }
        }
    }

    /// <summary>
    /// Copies the two fields from _Right into t and returns t; bytes 2 and 3 are untouched and the
    /// third parameter is not read.
    /// </summary>
    internal unsafe static std.ja* bue(std.ja* t, std.ja* _Right, void** __unnamed001)
    {
        *(short*)t = (short)(*(short*)_Right);
        *(int*)((byte*)t + 4) = *(int*)((byte*)_Right + 4);
        return t;
    }

    internal unsafe static OcaMessageSessionID* bug(std.hg _First, std.hg _Last, OcaMessageSessionID* _Dest, std.jn* _Al)
    {
        std._Nonscalar_ptr_iterator_tag nonscalar_ptr_iterator_tag = default(std._Nonscalar_ptr_iterator_tag);
        std._Nonscalar_ptr_iterator_tag nonscalar_ptr_iterator_tag2 = nonscalar_ptr_iterator_tag;
        return bvj(_First, _Last, _Dest, _Al, nonscalar_ptr_iterator_tag2);
    }

    internal unsafe static std.random_access_iterator_tag* buh(std.random_access_iterator_tag* t, OcaMessageSessionID** A_0)
    {
        return t;
    }

    /// <summary>
    /// Number of 8-byte elements between the two pointers; buo and buu divide by 24 and 200.
    /// </summary>
    internal unsafe static int bui(OcaMessageSessionID* _First, OcaMessageSessionID* _Last)
    {
        return (int)((byte*)_Last - (byte*)_First >> 3);
    }

    internal unsafe static void buj(OcaMessageSessionID** _Where, int _Off)
    {
        *(int*)_Where += _Off << 3;
    }

    internal unsafe static std.bh* bum(std.hj _First, std.hj _Last, std.bh* _Dest, std.ju* _Al)
    {
        std._Nonscalar_ptr_iterator_tag nonscalar_ptr_iterator_tag = default(std._Nonscalar_ptr_iterator_tag);
        std._Nonscalar_ptr_iterator_tag nonscalar_ptr_iterator_tag2 = nonscalar_ptr_iterator_tag;
        return bvp(_First, _Last, _Dest, _Al, nonscalar_ptr_iterator_tag2);
    }

    internal unsafe static std.random_access_iterator_tag* bun(std.random_access_iterator_tag* t, std.bh** A_0)
    {
        return t;
    }

    internal unsafe static int buo(std.bh* _First, std.bh* _Last)
    {
        return (int)(((byte*)_Last - (byte*)_First) / 24);
    }

    internal unsafe static void bup(std.bh** _Where, int _Off)
    {
        *(int*)_Where += _Off * 24;
    }

    internal unsafe static void buq(std.bh* _Left, std.bh* _Right)
    {
        cea(_Left, _Right);
    }

    internal unsafe static Ocp1NetworkSystemInterfaceID* bus(std.hm _First, std.hm _Last, Ocp1NetworkSystemInterfaceID* _Dest, std.kb* _Al)
    {
        std._Nonscalar_ptr_iterator_tag nonscalar_ptr_iterator_tag = default(std._Nonscalar_ptr_iterator_tag);
        std._Nonscalar_ptr_iterator_tag nonscalar_ptr_iterator_tag2 = nonscalar_ptr_iterator_tag;
        return bvu(_First, _Last, _Dest, _Al, nonscalar_ptr_iterator_tag2);
    }

    internal unsafe static std.random_access_iterator_tag* but(std.random_access_iterator_tag* t, Ocp1NetworkSystemInterfaceID** A_0)
    {
        return t;
    }

    internal unsafe static int buu(Ocp1NetworkSystemInterfaceID* _First, Ocp1NetworkSystemInterfaceID* _Last)
    {
        return (int)(((byte*)_Last - (byte*)_First) / 200);
    }

    internal unsafe static void buv(Ocp1NetworkSystemInterfaceID** _Where, int _Off)
    {
        *(int*)_Where += _Off * 200;
    }

    internal unsafe static std._Nonscalar_ptr_iterator_tag buy(std.gx* A_0, OcaMessageGeneral*** A_1)
    {
        std._Nonscalar_ptr_iterator_tag result = default(std._Nonscalar_ptr_iterator_tag);
        return result;
    }

    /// <summary>
    /// Adds the element distance to *_Off rather than overwriting it, so the caller must start the
    /// counter at a known value. bvk, bvq and bvv do the same for 8, 24 and 200 bytes.
    /// </summary>
    internal unsafe static void bva(OcaMessageGeneral** _First, OcaMessageGeneral** _Last, int* _Off, std.random_access_iterator_tag __unnamed003)
    {
        *_Off += (int)((byte*)_Last - (byte*)_First >> 2);
    }

    internal unsafe static void bvb(OcaMessageGeneral*** _Where, int _Off, std.random_access_iterator_tag __unnamed002)
    {
        *(int*)_Where += _Off << 2;
    }

    internal unsafe static OcaMessageGeneral** bvc(OcaMessageGeneral** _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Same two-field copy as bue, with the source typed std.lz.
    /// </summary>
    internal unsafe static std.ja* bvd(std.ja* t, std.lz* _Right, void** __unnamed001)
    {
        *(short*)t = (short)(*(short*)_Right);
        *(int*)((byte*)t + 4) = *(int*)((byte*)_Right + 4);
        return t;
    }

    internal unsafe static ushort* bvg(ushort* _Arg)
    {
        return _Arg;
    }

    internal unsafe static std._Nonscalar_ptr_iterator_tag bvi(std.hg* A_0, OcaMessageSessionID** A_1)
    {
        std._Nonscalar_ptr_iterator_tag result = default(std._Nonscalar_ptr_iterator_tag);
        return result;
    }

    internal unsafe static void bvk(OcaMessageSessionID* _First, OcaMessageSessionID* _Last, int* _Off, std.random_access_iterator_tag __unnamed003)
    {
        *_Off += (int)((byte*)_Last - (byte*)_First >> 3);
    }

    internal unsafe static void bvl(OcaMessageSessionID** _Where, int _Off, std.random_access_iterator_tag __unnamed002)
    {
        *(int*)_Where += _Off << 3;
    }

    internal unsafe static OcaMessageSessionID* bvm(OcaMessageSessionID* _Arg)
    {
        return _Arg;
    }

    internal unsafe static std._Nonscalar_ptr_iterator_tag bvo(std.hj* A_0, std.bh** A_1)
    {
        std._Nonscalar_ptr_iterator_tag result = default(std._Nonscalar_ptr_iterator_tag);
        return result;
    }

    internal unsafe static void bvq(std.bh* _First, std.bh* _Last, int* _Off, std.random_access_iterator_tag __unnamed003)
    {
        *_Off += (int)(((byte*)_Last - (byte*)_First) / 24);
    }

    internal unsafe static void bvr(std.bh** _Where, int _Off, std.random_access_iterator_tag __unnamed002)
    {
        *(int*)_Where += _Off * 24;
    }

    internal unsafe static std._Nonscalar_ptr_iterator_tag bvt(std.hm* A_0, Ocp1NetworkSystemInterfaceID** A_1)
    {
        std._Nonscalar_ptr_iterator_tag result = default(std._Nonscalar_ptr_iterator_tag);
        return result;
    }

    internal unsafe static void bvv(Ocp1NetworkSystemInterfaceID* _First, Ocp1NetworkSystemInterfaceID* _Last, int* _Off, std.random_access_iterator_tag __unnamed003)
    {
        *_Off += (int)(((byte*)_Last - (byte*)_First) / 200);
    }

    internal unsafe static void bvw(Ocp1NetworkSystemInterfaceID** _Where, int _Off, std.random_access_iterator_tag __unnamed002)
    {
        *(int*)_Where += _Off * 200;
    }

    internal unsafe static Ocp1NetworkSystemInterfaceID* bvx(Ocp1NetworkSystemInterfaceID* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Reads the raw element pointer held in the iterator's first int; bwc, bwf and bwi do the same
    /// for the other element sizes.
    /// </summary>
    internal unsafe static OcaMessageGeneral** bvz(std.gx* t)
    {
        return (OcaMessageGeneral**)(*(int*)t);
    }

    /// <summary>
    /// Pre-increments by one 4-byte element and returns the same iterator; the functions that
    /// follow do the same for 8, 24 and 200 bytes.
    /// </summary>
    internal unsafe static std.gx* bwa(std.gx* t)
    {
        *(int*)t += 4;
        return t;
    }

    internal unsafe static OcaMessageSessionID* bwc(std.hg* t)
    {
        return (OcaMessageSessionID*)(*(int*)t);
    }

    internal unsafe static std.hg* bwd(std.hg* t)
    {
        *(int*)t += 8;
        return t;
    }

    internal unsafe static std.bh* bwf(std.hj* t)
    {
        return (std.bh*)(*(int*)t);
    }

    internal unsafe static std.hj* bwg(std.hj* t)
    {
        *(int*)t += 24;
        return t;
    }

    internal unsafe static Ocp1NetworkSystemInterfaceID* bwi(std.hm* t)
    {
        return (Ocp1NetworkSystemInterfaceID*)(*(int*)t);
    }

    internal unsafe static std.hm* bwj(std.hm* t)
    {
        *(int*)t += 200;
        return t;
    }

    internal unsafe static std.gy* bwk(std.gy* t)
    {
        *(int*)t += 4;
        return t;
    }

    internal unsafe static std.hh* bwl(std.hh* t)
    {
        *(int*)t += 8;
        return t;
    }

    internal unsafe static std.hk* bwm(std.hk* t)
    {
        *(int*)t += 24;
        return t;
    }

    internal unsafe static std.hn* bwn(std.hn* t)
    {
        *(int*)t += 200;
        return t;
    }

    /// <summary>
    /// Returns t and ignores A_0.
    /// </summary>
    internal unsafe static Ocp1NetworkProxy* bxv(Ocp1NetworkProxy* t, Ocp1NetworkProxy* A_0)
    {
        return t;
    }

    /// <summary>
    /// Reaches the managed handler through the mm slot at byte offset 92 of the native handler,
    /// resolves it with byi, and passes every argument unchanged to InternalOnLabelChanged. byf
    /// must have filled that slot first. The five callbacks below follow the same route, each to
    /// its own Internal method.
    /// </summary>
    internal unsafe static void bxz(Ocp1NetworkNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaString* label, OcaPropertyChangeType changeType)
    {
        byi((mm*)((byte*)t + 92)).InternalOnLabelChanged(sessionID, context, emitterONo, label, changeType);
    }

    internal unsafe static void bya(Ocp1NetworkNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, uint owner, OcaPropertyChangeType changeType)
    {
        byi((mm*)((byte*)t + 92)).InternalOnOwnerChanged(sessionID, context, emitterONo, owner, changeType);
    }

    internal unsafe static void byb(Ocp1NetworkNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkNodeID* idAdvertised, OcaPropertyChangeType changeType)
    {
        byi((mm*)((byte*)t + 92)).InternalOnIDAdvertisedChanged(sessionID, context, emitterONo, idAdvertised, changeType);
    }

    internal unsafe static void byc(Ocp1NetworkNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkProxyNetworkSystemInterfaceIDList* interfaces, OcaPropertyChangeType changeType)
    {
        byi((mm*)((byte*)t + 92)).InternalOnSystemInterfacesChanged(sessionID, context, emitterONo, interfaces, changeType);
    }

    internal unsafe static void byd(Ocp1NetworkNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkProxyONoList* mediaPorts, OcaPropertyChangeType changeType)
    {
        byi((mm*)((byte*)t + 92)).InternalOnMediaPortsChanged(sessionID, context, emitterONo, mediaPorts, changeType);
    }

    internal unsafe static void bye(Ocp1NetworkNativeEventHandler* t, ushort sessionID, OcaBlob* context, uint emitterONo, OcaNetworkStatistics* statistics, OcaPropertyChangeType changeType)
    {
        byi((mm*)((byte*)t + 92)).InternalOnStatisticsChanged(sessionID, context, emitterONo, statistics, changeType);
    }

    /// <summary>
    /// Allocates a GCHandle of the default Normal kind for t, which keeps the handler from being
    /// collected while native memory refers to it. The handle value is stored as a 32-bit int in
    /// the first field of the slot, and it stays valid until byg frees it.
    /// </summary>
    internal unsafe static mm* byf(mm* @as, Ocp1NetworkEventHandler t)
    {
        IntPtr intPtr = (IntPtr)GCHandle.Alloc(t);
        *(int*)@as = (int)intPtr.ToPointer();
        return @as;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static void byg(mm* t)
    {
        // Rebuilds the handle from the stored int, frees it, and zeroes the slot. A second call
        // would convert IntPtr.Zero to a GCHandle, which throws InvalidOperationException.
        IntPtr value = new System.IntPtr((void*)(*(int*)t));
        GCHandle gcHandle = (GCHandle)value;
        gcHandle.Free();
        *(int*)t = 0;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static mm* byh(mm* @as, Ocp1NetworkEventHandler t)
    {
        IntPtr value = new System.IntPtr((void*)(*(int*)@as));
        GCHandle gcHandle = (GCHandle)value;
        // Retargets the existing handle in place, so nothing new is allocated and the stored int
        // remains valid.
        gcHandle.Target = t;
        return @as;
    }

    [SecuritySafeCritical]
    internal unsafe static Ocp1NetworkEventHandler byi(mm* t)
    {
        // The cast throws InvalidCastException if the handle targets another type, and it yields
        // null if Target is null; the callbacks above then fail when they call through the result.
        IntPtr value = new System.IntPtr((void*)(*(int*)t));
        GCHandle gcHandle = (GCHandle)value;
        return (Ocp1NetworkEventHandler)gcHandle.Target;
    }
}
