/*
 * Small pointer-level helpers for native container code: iterators and containers are handled as
 * raw 64-bit slots that are read, copied, moved forward by 8 bytes, or compared by address. Memory
 * comes from dwv and goes back through dww, with 8 bytes per std.ka element and 24 bytes per
 * std.lp node, so each release passes the same element size its allocation used. A managed
 * OcfHostInterface stays reachable from native memory through a GCHandle whose pointer sits in the
 * first 8 bytes of a HostHandle. AllocateHostHandle must run before GetHostInterface or
 * SetHostInterface, and FreeHostHandle ends that lifetime by zeroing the slot. HasTimedOut
 * measures elapsed time against a wrapping 32-bit counter read from fgs, while many other members
 * only cast a pointer or return an argument and leave the real work to forwarded calls such as
 * fgz, fio, fjv and fne.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using Oca.HostInterface.Interfaces;

internal partial class Module1
{
	/// <summary>
	/// Writes _Arg into the first 8 bytes of t, so t then holds that int address; returning t lets
	/// the call be chained in the same expression.
	/// </summary>
	internal static unsafe std.jg* StoreAddress(std.jg* t, int* _Arg)
	{
	  *(int**)t = _Arg;
	  return t;
	}

	/// <summary>
	/// Returns the slot address unchanged; the IOcfTimer pointer stored there is neither loaded nor
	/// copied.
	/// </summary>
	internal static unsafe IOcfTimer** PassThroughTimerSlot(IOcfTimer** _Src)
	{
	  return _Src;
	}

	/// <summary>
	/// Both operands hold an address in their first 8 bytes; subtracting them gives a byte
	/// distance, and the shift by 3 divides it by the 8-byte slot size. Example: 0x1040 minus
	/// 0x1000 is 64 bytes, and 64 &gt;&gt; 3 is 8 slots. If t lies before _Right, the arithmetic
	/// shift keeps the sign, so -64 yields -8.
	/// </summary>
	internal static unsafe long DistanceInElements(std.gq* t, std.gp* _Right)
	{
	  return (*(long*)t - *(long*)_Right) >> 3;
	}

	/// <summary>
	/// Same computation as the std.gq overload, for two std.gp positions; the count only means
	/// something when both point into the same array of 8-byte slots.
	/// </summary>
	internal static unsafe long DistanceInElements(std.gp* t, std.gp* _Right)
	{
	  return (*(long*)t - *(long*)_Right) >> 3;
	}

	/// <summary>
	/// Returns t; source is never read.
	/// </summary>
	internal static unsafe std._Any_tag* PassThroughTag(std._Any_tag* t, std.gm* source)
	{
	  return t;
	}

	/// <summary>
	/// Exchanges the two stored IOcfTimer pointers through a temporary, so only the pointer values
	/// move and the objects behind them are untouched. Passing the same slot twice leaves it
	/// unchanged.
	/// </summary>
	internal static unsafe void SwapSlots(IOcfTimer** _Left, IOcfTimer** _Right)
	{
	  IOcfTimer* t = *_Left;
	  *_Left = *_Right;
	  *_Right = t;
	}

	/// <summary>
	/// Moves the position stored in t forward by one 8-byte slot in place and returns the same t,
	/// so the caller sees the new position through t and through the result.
	/// </summary>
	internal static unsafe std.gr* AdvancePointer(std.gr* t)
	{
	  *(long*)t += 8L;
	  return t;
	}

	/// <summary>
	/// Loads the slot address currently stored in t, which is the position that
	/// AdvancePointer(std.gr*) moves forward.
	/// </summary>
	internal static unsafe IOcfTimer** LoadSlot(std.gr* t)
	{
	  return *(IOcfTimer***)t;
	}

	/// <summary>
	/// Same in-place 8-byte step as the std.gr overload.
	/// </summary>
	internal static unsafe std.gq* AdvancePointer(std.gq* t)
	{
	  *(long*)t += 8L;
	  return t;
	}

	/// <summary>
	/// Same in-place step; after each call on t, DistanceInElements(t, other) grows by exactly one.
	/// </summary>
	internal static unsafe std.gp* AdvancePointer(std.gp* t)
	{
	  *(long*)t += 8L;
	  return t;
	}

	/// <summary>
	/// Same exchange as SwapSlots, with an identical body.
	/// </summary>
	internal static unsafe void SwapSlots2(IOcfTimer** _Left, IOcfTimer** _Right)
	{
	  IOcfTimer* t = *_Left;
	  *_Left = *_Right;
	  *_Right = t;
	}

	internal static unsafe std.jd* PassThrough(std.jd* _Arg)
	{
	  return _Arg;
	}

	/// <summary>
	/// Reads the int address held in the first 8 bytes of _Tuple.
	/// </summary>
	internal static unsafe int* ReadPointer(std.jd* _Tuple)
	{
	  return *(int**)_Tuple;
	}

	internal static unsafe std.je* PassThrough(std.je* _Arg)
	{
	  return _Arg;
	}

	internal static unsafe int* ReadPointer(std.je* _Tuple)
	{
	  return *(int**)_Tuple;
	}

	internal static unsafe int* PassThrough(int* _Arg)
	{
	  return _Arg;
	}

	/// <summary>
	/// Returns t unchanged; source is never read, so no field is copied here.
	/// </summary>
	internal static unsafe OcfHostInterfaceConstants* PassThrough(OcfHostInterfaceConstants* t, OcfHostInterfaceConstants* source)
	{
	  return t;
	}

	internal static unsafe OcfHostInterfaceConstants* PassThrough2(OcfHostInterfaceConstants* t, OcfHostInterfaceConstants* source)
	{
	  return t;
	}

	/// <summary>
	/// Reads the current tick from fgs and reports whether period ticks have passed since
	/// startTime. Without a wrap, the elapsed value is now - startTime. When now is smaller, the
	/// unsigned subtraction wraps around: startTime 4294967290 and now 3 give 9, and subtracting
	/// one more makes the compared value 8. A period of 0 yields true in both branches, because any
	/// uint is at least 0.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool HasTimedOut(uint startTime, uint period)
	{
	  uint now = fgs();
	  if (startTime <= now)
	  {
	    return now - startTime >= period;
	  }
	  return now - startTime - 1U >= period;
	}

	/// <summary>
	/// The first 8 bytes of the HostHandle hold the IntPtr of a GCHandle made by
	/// AllocateHostHandle; that IntPtr is turned back into the handle and its Target is cast to
	/// OcfHostInterface. A null Target, as after SetHostInterface with null, comes back as null. A
	/// slot zeroed by FreeHostHandle makes GCHandle.FromIntPtr throw InvalidOperationException.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static OcfHostInterface GetHostInterface(HostHandle* t)
	{
	  IntPtr intPtr = new IntPtr((void*)(*(long*)t));
	  return (OcfHostInterface)GCHandle.FromIntPtr(intPtr).Target;
	}

	/// <summary>
	/// Reuses the existing GCHandle and changes only its Target, so the pointer stored in the
	/// HostHandle stays valid and no second handle needs freeing. The slot must already hold a live
	/// handle from AllocateHostHandle.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static HostHandle* SetHostInterface(HostHandle* _PropStruct, OcfHostInterface value)
	{
	  IntPtr intPtr = new IntPtr((void*)(*(long*)_PropStruct));
	  GCHandle gchandle = (GCHandle)intPtr;
	  gchandle.Target = value;
	  return _PropStruct;
	}

	/// <summary>
	/// Releases the GCHandle so it no longer keeps the OcfHostInterface alive, then zeroes the
	/// slot. After that, a later GetHostInterface, SetHostInterface or second FreeHostHandle meets
	/// a zero handle and throws rather than reaching a released one.
	/// </summary>
	[DebuggerStepThrough]
	[SecurityCritical]
	internal unsafe static void FreeHostHandle(HostHandle* t)
	{
	  IntPtr intPtr = new IntPtr((void*)(*(long*)t));
	  GCHandle gchandle = (GCHandle)intPtr;
	  gchandle.Free();
	  *(long*)t = 0L;
	}

	/// <summary>
	/// Creates a normal-strength GCHandle, which keeps value from being collected while native
	/// memory holds only the raw pointer, and writes that pointer into the HostHandle. Whatever the
	/// slot held before is overwritten, not freed, so pairing each allocation with one
	/// FreeHostHandle keeps handles from piling up.
	/// </summary>
	internal unsafe static HostHandle* AllocateHostHandle(HostHandle* _PropStruct, OcfHostInterface value)
	{
	  IntPtr intPtr = (IntPtr)GCHandle.Alloc(value);
	  *(void**)_PropStruct = intPtr.ToPointer();
	  return _PropStruct;
	}

	/// <summary>
	/// Returns null for every t, so no iterator of this kind reports an owning container.
	/// </summary>
	internal static unsafe std._Container_base0* NullContainerBase(std._Iterator_base0* t)
	{
	  return null;
	}

	internal static unsafe OcfConfigurationHelper.IConfigurationChangedEventHandler* PassThrough(OcfConfigurationHelper.IConfigurationChangedEventHandler* t, OcfConfigurationHelper.IConfigurationChangedEventHandler* source)
	{
	  return t;
	}

	internal static unsafe OcfConfigurationHelper.EventHandlerDelegate* PassThrough(OcfConfigurationHelper.EventHandlerDelegate* t, OcfConfigurationHelper.EventHandlerDelegate* source)
	{
	  return t;
	}

	/// <summary>
	/// Calls SetOcfConfigurationDelegate on t first; only when bit 0 of flags is set is the block
	/// then passed to delete with a size of 8 bytes. With flags 0 the memory is left to the caller,
	/// while flags 1 or 3 hand it to delete. The original pointer t is returned either way.
	/// </summary>
	internal static unsafe void* ReleaseDelegateBlock(OcfConfigurationHelper.EventHandlerDelegate* t, uint flags)
	{
	  Module1.SetOcfConfigurationDelegate(t);
	  if ((flags & 1U) != 0U)
	  {
	    Module1.delete(t, 8UL);
	  }
	  return t;
	}

	internal static unsafe OcfConfigurationHelper* PassThrough(OcfConfigurationHelper* t, OcfConfigurationHelper* source)
	{
	  return t;
	}

	internal static unsafe OcfConfigurationHelper* PassThrough2(OcfConfigurationHelper* t, OcfConfigurationHelper* source)
	{
	  return t;
	}

	internal static unsafe std.km* PassThrough(std.km* t, std.km* source)
	{
	  return t;
	}

	internal static unsafe std.km* PassThrough2(std.km* t, std.km* source)
	{
	  return t;
	}

	internal static unsafe std.ko* PassThrough(std.ko* t, std.ko* source)
	{
	  return t;
	}

	/// <summary>
	/// Loads the pointer kept in the first 8 bytes of t and passes it to dww as one 24-byte
	/// element, the node size that std.kp and std.ko allocate with.
	/// </summary>
	internal static unsafe void DeallocateBuffer(std.kt* t)
	{
	  Module1.dww((void*)*(long*)t, 1UL, 24UL);
	}

	internal static unsafe std.kv* PassThrough(std.kv* t, std.kv* source)
	{
	  return t;
	}

	internal static unsafe std.jw* PassThrough(std.jw* t, std.jw* source)
	{
	  return t;
	}

	internal static unsafe std.jw* PassThrough2(std.jw* t, std.jw* source)
	{
	  return t;
	}

	/// <summary>
	/// Copies only the leading float of source into t; nothing past the first 4 bytes is touched.
	/// </summary>
	internal static unsafe std.lc* AssignFloat(std.lc* t, std.lc* source)
	{
	  *(float*)t = *(float*)source;
	  return t;
	}

	internal static unsafe std.ld* PassThrough(std.ld* t, std.ld* source)
	{
	  return t;
	}

	internal static unsafe std.ld* PassThrough2(std.ld* t, std.ld* source)
	{
	  return t;
	}

	internal static unsafe std.jx* PassThrough(std.jx* t, std.jx* source)
	{
	  return t;
	}

	internal static unsafe std.jx* PassThrough2(std.jx* t, std.jx* source)
	{
	  return t;
	}

	/// <summary>
	/// Sets the leading float of t to 0 and leaves the other bytes as they were.
	/// </summary>
	internal static unsafe void ResetValue(std.lf* t)
	{
	  *(float*)t = 0f;
	}

	/// <summary>
	/// Views the NativeBlock64 as a std.lh and forwards it to fim; the other NativeBlock64 members
	/// rely on the same view.
	/// </summary>
	internal static unsafe void ReleaseStorage(NativeBlock64* t)
	{
	  Module1.fim((std.lh*)t);
	}

	/// <summary>
	/// The float sits at offset 0 of std.lh, so the cast gives its address; ReadFloat reads that
	/// same location.
	/// </summary>
	internal static unsafe float* AsFloatPointer(std.lh* t)
	{
	  return (float*)t;
	}

	internal static unsafe float* AsFloatPointer2(std.lh* t)
	{
	  return (float*)t;
	}

	/// <summary>
	/// Does nothing; both arguments are ignored.
	/// </summary>
	internal static unsafe void NoOp(std.lh* t, std._Nil nil)
	{
	}

	/// <summary>
	/// Passes result to fhk and returns that same pointer, so whatever fhk writes there is what the
	/// caller receives.
	/// </summary>
	internal static unsafe std.kb* ConstructRange(std.lh* t, std.kb* result, IOcfSelectable** _Keyval)
	{
	  Module1.fhk(t, result, _Keyval);
	  return result;
	}

	/// <summary>
	/// Same shape as ConstructRange, but forwards to hom instead of fhk.
	/// </summary>
	internal static unsafe std.kb* ConstructRange2(std.lh* t, std.kb* result, IOcfSelectable** _Keyval)
	{
	  Module1.hom(t, result, _Keyval);
	  return result;
	}

	internal static unsafe float ReadFloat(std.lh* t)
	{
	  return *(float*)t;
	}

	/// <summary>
	/// Returns a fixed limit that does not depend on what t holds.
	/// </summary>
	internal static unsafe ulong MaxSize(std.lh* t)
	{
	  return 1152921504606846975UL;
	}

	/// <summary>
	/// Returns result untouched; t is not read.
	/// </summary>
	internal static unsafe std.lk* PassThrough(std.lh* t, std.lk* result)
	{
	  return result;
	}

	/// <summary>
	/// Returns a fixed bound, the same value MaxSize reports for std.lq, std.kp and std.ko, whose
	/// nodes are allocated at 24 bytes each.
	/// </summary>
	internal static unsafe ulong MaxElementCount(std.lh* t)
	{
	  return 768614336404564650UL;
	}

	/// <summary>
	/// Skips fgz when t and _Right are the same object, so self-assignment never reaches fgz; t is
	/// returned in both cases for chaining.
	/// </summary>
	internal static unsafe std.lh* AssignFrom(std.lh* t, std.lh* _Right)
	{
	  if (t != _Right)
	  {
	    Module1.fgz(t, _Right);
	  }
	  return t;
	}

	internal static unsafe std.jw* PassThrough(NativeBlock64* t, std.jw* result)
	{
	  return result;
	}

	internal static unsafe std.jx* PassThrough(NativeBlock64* t, std.jx* result)
	{
	  return result;
	}

	/// <summary>
	/// Forwards to fhh after viewing both blocks as std.lh; nothing is returned.
	/// </summary>
	internal static unsafe void CopyAssign(NativeBlock64* t, NativeBlock64* _Right)
	{
	  Module1.fhh((std.lh*)t, (std.lh*)_Right);
	}

	/// <summary>
	/// Forwards to the three-argument fio with _Al; CopyInto below calls fio without an allocator.
	/// </summary>
	internal static unsafe NativeBlock64* CopyIntoWithAllocator(NativeBlock64* t, NativeBlock64* _Right, std.lk* _Al)
	{
	  Module1.fio((std.lh*)t, (std.lh*)_Right, _Al);
	  return t;
	}

	internal static unsafe NativeBlock64* CopyInto(NativeBlock64* t, NativeBlock64* _Right)
	{
	  Module1.fio((std.lh*)t, (std.lh*)_Right);
	  return t;
	}

	/// <summary>
	/// Same self-assignment guard as AssignFrom(std.lh*), applied after viewing both NativeBlock64
	/// values as std.lh.
	/// </summary>
	internal static unsafe NativeBlock64* AssignFrom(NativeBlock64* t, NativeBlock64* _Right)
	{
	  if (t != _Right)
	  {
	    Module1.fgz((std.lh*)t, (std.lh*)_Right);
	  }
	  return t;
	}

	/// <summary>
	/// Forwards both blocks and the allocator to fsf, then returns t.
	/// </summary>
	internal static unsafe NativeBlock64* AssignFromAllocator(NativeBlock64* t, NativeBlock64* _Right, std.lk* _Al)
	{
	  Module1.fsf((std.lh*)t, (std.lh*)_Right, _Al);
	  return t;
	}

	/// <summary>
	/// Returns 0 for every key, so all keys map to the same index.
	/// </summary>
	internal static unsafe int ZeroIndex(IOcfSelectable** key)
	{
	  return 0;
	}

	internal static unsafe IOcfSelectable** PassThrough(IOcfSelectable** _Val)
	{
	  return _Val;
	}

	internal static unsafe float* AsFloatPointer(std.lf* t)
	{
	  return (float*)t;
	}

	internal static unsafe float* AsFloatPointer2(std.lf* t)
	{
	  return (float*)t;
	}

	internal static unsafe std.jw* AsHashPointer(std.lf* t)
	{
	  return (std.jw*)t;
	}

	internal static unsafe std.jx* AsKeyPointer(std.lf* t)
	{
	  return (std.jx*)t;
	}

	/// <summary>
	/// Compares the two stored IOcfSelectable pointers as 64-bit values, so keys differ exactly
	/// when they hold different addresses; t is not read.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsDifferent(std.lf* t, IOcfSelectable** _Keyval1, IOcfSelectable** _Keyval2)
	{
	  return *(long*)_Keyval1 != *(long*)_Keyval2;
	}

	/// <summary>
	/// Resets the leading float to 0; _Hasharg and _Keyeqarg arrive by value and are not stored.
	/// </summary>
	internal static unsafe std.lf* InitializeZero(std.lf* t, std.jx _Hasharg, std.jw _Keyeqarg)
	{
	  *(float*)t = 0f;
	  return t;
	}

	/// <summary>
	/// Each AsNodeBase overload returns t as a std.lc pointer at offset 0, with no adjustment.
	/// </summary>
	internal static unsafe std.lc* AsNodeBase(std.le* t)
	{
	  return (std.lc*)t;
	}

	internal static unsafe std.lc* AsNodeBase2(std.le* t)
	{
	  return (std.lc*)t;
	}

	internal static unsafe std.lc* AsNodeBase3(std.le* t)
	{
	  return (std.lc*)t;
	}

	internal static unsafe std.lc* AsNodeBase4(std.le* t)
	{
	  return (std.lc*)t;
	}

	/// <summary>
	/// Each AsHeadPointer overload likewise returns t at offset 0, viewed as std.jx.
	/// </summary>
	internal static unsafe std.jx* AsHeadPointer(std.le* t)
	{
	  return (std.jx*)t;
	}

	internal static unsafe std.jx* AsHeadPointer2(std.le* t)
	{
	  return (std.jx*)t;
	}

	internal static unsafe std.jx* AsHeadPointer3(std.le* t)
	{
	  return (std.jx*)t;
	}

	internal static unsafe std.jx* AsHeadPointer4(std.le* t)
	{
	  return (std.jx*)t;
	}

	/// <summary>
	/// All these casts point at offset 0, so AsFloatPointer and AsComparerPointer on the same
	/// std.lc give the same address.
	/// </summary>
	internal static unsafe float* AsFloatPointer(std.lc* t)
	{
	  return (float*)t;
	}

	internal static unsafe float* AsFloatPointer2(std.lc* t)
	{
	  return (float*)t;
	}

	internal static unsafe float* AsFloatPointer3(std.lc* t)
	{
	  return (float*)t;
	}

	internal static unsafe float* AsFloatPointer4(std.lc* t)
	{
	  return (float*)t;
	}

	internal static unsafe std.jw* AsComparerPointer(std.lc* t)
	{
	  return (std.jw*)t;
	}

	internal static unsafe std.jw* AsComparerPointer2(std.lc* t)
	{
	  return (std.jw*)t;
	}

	internal static unsafe std.jw* AsComparerPointer3(std.lc* t)
	{
	  return (std.jw*)t;
	}

	internal static unsafe std.jw* AsComparerPointer4(std.lc* t)
	{
	  return (std.jw*)t;
	}

	/// <summary>
	/// Equality here is address identity of the two stored IOcfSelectable pointers, the exact
	/// inverse of IsDifferent(std.lf*, ...).
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool AreEqual(std.jw* t, IOcfSelectable** _Left, IOcfSelectable** _Right)
	{
	  return *(long*)_Left == *(long*)_Right;
	}

	/// <summary>
	/// Views t as the slot that holds a std.ka pointer at offset 0.
	/// </summary>
	internal static unsafe std.ka** AsElementSlot(std.lb* t)
	{
	  return (std.ka**)t;
	}

	internal static unsafe std.ka** AsElementSlot2(std.lb* t)
	{
	  return (std.ka**)t;
	}

	/// <summary>
	/// AsAllocatorPointer and AsAllocatorPointer3 both return t at offset 0 as std.ku;
	/// AsAllocatorPointer2 and AsAllocatorPointer4 do the same as std.ky.
	/// </summary>
	internal static unsafe std.ku* AsAllocatorPointer(std.lb* t)
	{
	  return (std.ku*)t;
	}

	internal static unsafe std.ku* AsAllocatorPointer3(std.lb* t)
	{
	  return (std.ku*)t;
	}

	internal static unsafe std.ky* AsAllocatorPointer2(std.lb* t)
	{
	  return (std.ky*)t;
	}

	internal static unsafe std.ky* AsAllocatorPointer4(std.lb* t)
	{
	  return (std.ky*)t;
	}

	/// <summary>
	/// These NoOp overloads leave t and their other arguments untouched.
	/// </summary>
	internal static unsafe void NoOp(std.lb* t, std.lb* _Right)
	{
	}

	internal static unsafe void NoOp(std.lb* t)
	{
	}

	internal static unsafe void NoOp(std.lb* t, std.ky* _Al)
	{
	}

	internal static unsafe void NoOp2(std.lb* t, std.ky* _Al)
	{
	}

	internal static unsafe void NoOp(NativeCacheBlock* t, std.ka* first, std.ka* last)
	{
	}

	internal static unsafe void NoOp2(NativeCacheBlock* t, std.ka* _First, std.ka* _Last)
	{
	}

	/// <summary>
	/// Hands _Where by value, along with _Count copies of _Val, to fjv and returns result
	/// afterwards. The overload below covers the case where _Count is 1.
	/// </summary>
	internal static unsafe std.kg* InsertCopies(NativeCacheBlock* t, std.kg* result, std.kf _Where, ulong _Count, std.ka* _Val)
	{
	  Module1.fjv(t, result, _Where, _Count, _Val);
	  return result;
	}

	internal static unsafe std.kg* InsertCopies(NativeCacheBlock* t, std.kg* result, std.kf _Where, std.ka* _Val)
	{
	  Module1.fjv(t, result, _Where, 1UL, _Val);
	  return result;
	}

	/// <summary>
	/// Loads the pointer stored at offset 0 of the block, the base address that GetElementAt
	/// indexes from.
	/// </summary>
	internal static unsafe std.ka* GetBegin(NativeCacheBlock* t)
	{
	  return *(std.ka**)t;
	}

	internal static unsafe std.ka* GetBegin2(NativeCacheBlock* t)
	{
	  return *(std.ka**)t;
	}

	/// <summary>
	/// Adds _Pos * 8 to the base pointer at offset 0, giving the address of the 8-byte element at
	/// _Pos; a base of 0x2000 with _Pos 3 gives 0x2018. _Pos is not compared with any size here, so
	/// the caller must keep it in range.
	/// </summary>
	internal static unsafe std.ka* GetElementAt(NativeCacheBlock* t, ulong _Pos)
	{
	  return (std.ka*)((long)(_Pos * 8UL) + *(long*)t);
	}

	internal static unsafe std.ka* GetElementAt2(NativeCacheBlock* t, ulong _Pos)
	{
	  return (std.ka*)((long)(_Pos * 8UL) + *(long*)t);
	}

	internal static unsafe std.kw* PassThrough(NativeCacheBlock* t, std.kw* result)
	{
	  return result;
	}

	/// <summary>
	/// Fixed limit shared with the other allocators that hand out 8-byte elements through dwv.
	/// </summary>
	internal static unsafe ulong MaxSize(NativeCacheBlock* t)
	{
	  return 2305843009213693951UL;
	}

	/// <summary>
	/// Delegates to fla; InitIterator2 below uses flb, and the std.kf overloads use fld and
	/// CopyHandle.
	/// </summary>
	internal static unsafe std.lm* InitIterator(NativeCacheBlock* t, std.lm* result)
	{
	  Module1.fla(t, result);
	  return result;
	}

	internal static unsafe std.lm* InitIterator2(NativeCacheBlock* t, std.lm* result)
	{
	  Module1.flb(t, result);
	  return result;
	}

	internal static unsafe std.kf* InitIterator(NativeCacheBlock* t, std.kf* result)
	{
	  Module1.fld(t, result);
	  return result;
	}

	/// <summary>
	/// Builds the iterator through CopyHandle, so it starts at the pointer stored at offset 0 of
	/// the block, the same address GetBegin returns.
	/// </summary>
	internal static unsafe std.kf* InitIterator2(NativeCacheBlock* t, std.kf* result)
	{
	  Module1.CopyHandle(t, result);
	  return result;
	}

	/// <summary>
	/// Copies the first 8 bytes of the container into result, so the iterator holds the container's
	/// leading pointer.
	/// </summary>
	internal static unsafe std.kf* CopyHandle(NativeCacheBlock* t, std.kf* result)
	{
	  *(long*)result = *(long*)t;
	  return result;
	}

	internal static unsafe std.kg* CopyHandle(NativeCacheBlock* t, std.kg* result)
	{
	  *(long*)result = *(long*)t;
	  return result;
	}

	internal static unsafe void ClearContainer(NativeCacheBlock* t)
	{
	  Module1.fjw(t);
	}

	/// <summary>
	/// Forwards to ftk and returns result afterwards.
	/// </summary>
	internal static unsafe std.kg* InsertAt(NativeCacheBlock* t, std.kg* result, std.kf _Where, std.ka* _Val)
	{
	  Module1.ftk(t, result, _Where, _Val);
	  return result;
	}

	internal static unsafe std.ku* AsAllocatorPointer(std.la* t)
	{
	  return (std.ku*)t;
	}

	internal static unsafe std.ku* AsAllocatorPointer2(std.la* t)
	{
	  return (std.ku*)t;
	}

	internal static unsafe std.ku* AsAllocatorPointer3(std.la* t)
	{
	  return (std.ku*)t;
	}

	internal static unsafe std.ku* AsAllocatorPointer4(std.la* t)
	{
	  return (std.ku*)t;
	}

	internal static unsafe std.ky* AsBlockPointer(std.la* t)
	{
	  return (std.ky*)t;
	}

	internal static unsafe std.ky* AsBlockPointer2(std.la* t)
	{
	  return (std.ky*)t;
	}

	internal static unsafe std.ky* AsBlockPointer3(std.la* t)
	{
	  return (std.ky*)t;
	}

	internal static unsafe std.ky* AsBlockPointer4(std.la* t)
	{
	  return (std.ky*)t;
	}

	/// <summary>
	/// Fixed limit that depends on neither t nor nil.
	/// </summary>
	internal static unsafe ulong MaxSize(std.ky* t, std._Nil nil)
	{
	  return 2305843009213693951UL;
	}

	/// <summary>
	/// Hands _Ptr and _Count to dww with an element size of 8, the same size AllocateBlock passes
	/// to dwv.
	/// </summary>
	internal static unsafe void FreeBlock(std.ky* t, std.ka* _Ptr, ulong _Count)
	{
	  Module1.dww((void*)_Ptr, _Count, 8UL);
	}

	/// <summary>
	/// Asks dwv for _Count elements of 8 bytes; hint and nil are ignored, and the flag passed is
	/// always true.
	/// </summary>
	internal static unsafe std.ka* AllocateBlock(std.ky* t, ulong _Count, void* hint, std._Nil nil)
	{
	  return (std.ka*)dwv(_Count, 8UL, true);
	}

	internal static unsafe std.ka* AllocateBlock(std.ky* t, ulong _Count)
	{
	  return (std.ka*)dwv(_Count, 8UL, true);
	}

	internal static unsafe std.ky* PassThrough(std.ky* t, std.ky* _Right)
	{
	  return t;
	}

	internal static unsafe std.ky* PassThrough2(std.ky* t, std.ky* _Right)
	{
	  return t;
	}

	internal static unsafe std.ky* PassThrough3(std.ky* t, std.ky* _Right)
	{
	  return t;
	}

	/// <summary>
	/// Assignment only returns t; no field of either std.ky is read or written.
	/// </summary>
	[SpecialName]
	internal static unsafe std.ky* Assign(std.ky* t, std.ky* _Right)
	{
	  return t;
	}

	internal static unsafe std.ky* Assign(std.ky* t)
	{
	  return t;
	}

	/// <summary>
	/// Returns _Val unchanged; t is not read.
	/// </summary>
	internal static unsafe std.ka* PassThrough(std.ky* t, std.ka* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.ka* PassThrough2(std.ky* t, std.ka* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.ky* PassThrough(std.ky* t, std.ky* result, std._Nil nil)
	{
	  return result;
	}

	internal static unsafe ulong MaxSize(std.kw* t, std._Nil nil)
	{
	  return 2305843009213693951UL;
	}

	/// <summary>
	/// Same 8-byte release through dww as the std.ky allocator.
	/// </summary>
	internal static unsafe void FreeBlock(std.kw* t, std.ka* _Ptr, ulong _Count)
	{
	  Module1.dww((void*)_Ptr, _Count, 8UL);
	}

	/// <summary>
	/// Same 8-byte request to dwv as the std.ky allocator; hint and nil are ignored.
	/// </summary>
	internal static unsafe std.ka* AllocateBlock(std.kw* t, ulong _Count, void* hint, std._Nil nil)
	{
	  return (std.ka*)dwv(_Count, 8UL, true);
	}

	internal static unsafe std.ka* AllocateBlock(std.kw* t, ulong _Count)
	{
	  return (std.ka*)dwv(_Count, 8UL, true);
	}

	internal static unsafe std.kw* PassThrough(std.kw* t, std.kw* _Right)
	{
	  return t;
	}

	internal static unsafe std.kw* PassThrough3(std.kw* t, std.kw* _Right)
	{
	  return t;
	}

	internal static unsafe std.kw* PassThrough4(std.kw* t, std.kw* _Right)
	{
	  return t;
	}

	[SpecialName]
	internal static unsafe std.kw* Assign(std.kw* t, std.kw* _Right)
	{
	  return t;
	}

	internal static unsafe std.kw* Assign(std.kw* t)
	{
	  return t;
	}

	internal static unsafe std.ka* PassThrough(std.kw* t, std.ka* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.ka* PassThrough2(std.kw* t, std.ka* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.kw* PassThrough(std.kw* t, std.kw* result, std._Nil nil)
	{
	  return result;
	}

	internal static unsafe ulong MaxSize(std.kv* t)
	{
	  return 2305843009213693951UL;
	}

	/// <summary>
	/// Same 8-byte request to dwv; hint is ignored.
	/// </summary>
	internal static unsafe std.ka* AllocateBlock(std.kv* t, ulong _Count, void* hint)
	{
	  return (std.ka*)dwv(_Count, 8UL, true);
	}

	internal static unsafe std.ka* AllocateBlock(std.kv* t, ulong _Count)
	{
	  return (std.ka*)dwv(_Count, 8UL, true);
	}

	internal static unsafe void FreeBlock(std.kv* t, std.ka* _Ptr, ulong _Count)
	{
	  Module1.dww((void*)_Ptr, _Count, 8UL);
	}

	[SpecialName]
	internal static unsafe std.kv* Assign(std.kv* t, std.kv* source)
	{
	  return t;
	}

	internal static unsafe std.kv* Assign(std.kv* t)
	{
	  return t;
	}

	internal static unsafe std.ka* PassThrough(std.kv* t, std.ka* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.ka* PassThrough2(std.kv* t, std.ka* _Val)
	{
	  return _Val;
	}

	/// <summary>
	/// Views offset 0 of t as the slot holding a std.lp node pointer, the same slot FreeBuffer
	/// reads.
	/// </summary>
	internal static unsafe std.lp** AsNodeSlot(std.ks* t)
	{
	  return (std.lp**)t;
	}

	internal static unsafe std.lp** AsNodeSlot2(std.ks* t)
	{
	  return (std.lp**)t;
	}

	internal static unsafe std.kn* AsNodeBase(std.ks* t)
	{
	  return (std.kn*)t;
	}

	internal static unsafe std.kn* AsNodeBase2(std.ks* t)
	{
	  return (std.kn*)t;
	}

	internal static unsafe std.kp* AsHeadPointer(std.ks* t)
	{
	  return (std.kp*)t;
	}

	internal static unsafe std.kp* AsHeadPointer2(std.ks* t)
	{
	  return (std.kp*)t;
	}

	internal static unsafe void NoOp(std.ks* t, std.ks* _Right)
	{
	}

	internal static unsafe void NoOp(std.ks* t)
	{
	}

	/// <summary>
	/// Releases one node through dww as a single 24-byte element, the size std.kp and std.ko
	/// allocate nodes with.
	/// </summary>
	internal static unsafe void FreeNode(std.ks* t, std.lp* _Pnode)
	{
	  Module1.dww((void*)_Pnode, 1UL, 24UL);
	}

	/// <summary>
	/// Passes two null pointers to fmq and returns the node it produces.
	/// </summary>
	internal static unsafe std.lp* CreateHead(std.ks* t)
	{
	  return Module1.fmq(t, null, null);
	}

	internal static unsafe void NoOp(std.ks* t, std.kp* _Al)
	{
	}

	internal static unsafe void NoOp2(std.ks* t, std.kp* _Al)
	{
	}

	/// <summary>
	/// Frees the node pointer kept at offset 0 of t as one 24-byte element; t still holds the old
	/// address afterwards.
	/// </summary>
	internal static unsafe void FreeBuffer(std.ks* t)
	{
	  Module1.dww((void*)*(long*)t, 1UL, 24UL);
	}

	/// <summary>
	/// A node's first 8 bytes hold a std.lp pointer, so the node address is also the address of
	/// that link.
	/// </summary>
	internal static unsafe std.lp** AsNodeSlot(std.lp* _Pnode)
	{
	  return (std.lp**)_Pnode;
	}

	internal static unsafe void FreeNode(std.kt* t, std.lp* _Pnode)
	{
	  Module1.dww((void*)_Pnode, 1UL, 24UL);
	}

	internal static unsafe void ClearTree(std.lq* t)
	{
	  Module1.fnn(t);
	}

	/// <summary>
	/// Forwards every argument to fne, including _Count, which fne receives as given rather than
	/// recomputed here.
	/// </summary>
	internal static unsafe void TransferRange(std.lq* t, std.kb _Where, std.lq* _Right, std.kb _First, std.kb _Last, ulong _Count)
	{
	  Module1.fne(t, _Where, _Right, _First, _Last, _Count);
	}

	/// <summary>
	/// Forwards t to fuk together with a local std.kj value; InitNilSentinel passes fum a std.kk
	/// value in the same way.
	/// </summary>
	internal static unsafe void InitRootSentinel(std.lq* t)
	{
	  std.kj rootTag;
	  Module1.fuk(t, rootTag);
	}

	internal static unsafe void InitNilSentinel(std.lq* t)
	{
	  std.kk nilTag;
	  Module1.fum(t, nilTag);
	}

	/// <summary>
	/// The three SpliceInto overloads differ only in how much of _Right they name (a range, a
	/// single start, or nothing more) and forward to hqt, hqu and hqv respectively.
	/// </summary>
	internal static unsafe void SpliceInto(std.lq* t, std.kb _Where, std.lq* _Right, std.kb _First, std.kb _Last)
	{
	  Module1.hqt(t, _Where, _Right, _First, _Last);
	}

	internal static unsafe void SpliceInto(std.lq* t, std.kb _Where, std.lq* _Right, std.kb _First)
	{
	  Module1.hqu(t, _Where, _Right, _First);
	}

	internal static unsafe void SpliceInto(std.lq* t, std.kb _Where, std.lq* _Right)
	{
	  Module1.hqv(t, _Where, _Right);
	}

	internal static unsafe std.lk* PassThrough(std.lq* t, std.lk* result)
	{
	  return result;
	}

	internal static unsafe ulong MaxSize(std.lq* t)
	{
	  return 768614336404564650UL;
	}

	/// <summary>
	/// Delegates to foi; InitIterator2 below uses foj instead.
	/// </summary>
	internal static unsafe std.lr* InitIterator(std.lq* t, std.lr* result)
	{
	  Module1.foi(t, result);
	  return result;
	}

	internal static unsafe std.lr* InitIterator2(std.lq* t, std.lr* result)
	{
	  Module1.foj(t, result);
	  return result;
	}

	/// <summary>
	/// Uses CopyHandle, so the iterator holds the pointer at offset 0 of the tree; InitIterator2
	/// goes through foo instead.
	/// </summary>
	internal static unsafe std.kb* InitIterator(std.lq* t, std.kb* result)
	{
	  Module1.CopyHandle(t, result);
	  return result;
	}

	internal static unsafe std.kb* InitIterator2(std.lq* t, std.kb* result)
	{
	  Module1.foo(t, result);
	  return result;
	}

	/// <summary>
	/// Each CopyHandle overload for std.lq copies the first 8 bytes of the tree into result
	/// unchanged.
	/// </summary>
	internal static unsafe std.ka* CopyHandle(std.lq* t, std.ka* result)
	{
	  *(long*)result = *(long*)t;
	  return result;
	}

	internal static unsafe std.lt* CopyHandle(std.lq* t, std.lt* result)
	{
	  *(long*)result = *(long*)t;
	  return result;
	}

	internal static unsafe std.kb* CopyHandle(std.lq* t, std.kb* result)
	{
	  *(long*)result = *(long*)t;
	  return result;
	}

	internal static unsafe std.kl* CopyHandle(std.lq* t, std.kl* result)
	{
	  *(long*)result = *(long*)t;
	  return result;
	}

	internal static unsafe std.kn* AsNodeBase(std.kr* t)
	{
	  return (std.kn*)t;
	}

	internal static unsafe std.kn* AsNodeBase2(std.kr* t)
	{
	  return (std.kn*)t;
	}

	internal static unsafe std.kn* AsNodeBase3(std.kr* t)
	{
	  return (std.kn*)t;
	}

	internal static unsafe std.kn* AsNodeBase4(std.kr* t)
	{
	  return (std.kn*)t;
	}

	internal static unsafe std.kp* AsHeadPointer(std.kr* t)
	{
	  return (std.kp*)t;
	}

	internal static unsafe std.kp* AsHeadPointer2(std.kr* t)
	{
	  return (std.kp*)t;
	}

	internal static unsafe std.kp* AsHeadPointer3(std.kr* t)
	{
	  return (std.kp*)t;
	}

	internal static unsafe std.kp* AsHeadPointer4(std.kr* t)
	{
	  return (std.kp*)t;
	}

	/// <summary>
	/// Fixed limit, the same value used by the other 24-byte node allocators.
	/// </summary>
	internal static unsafe ulong MaxSize(std.kp* t, std._Nil nil)
	{
	  return 768614336404564650UL;
	}

	/// <summary>
	/// Frees _Count nodes of 24 bytes through dww; AllocateBlock on std.kp uses the same 24-byte
	/// size with dwv.
	/// </summary>
	internal static unsafe void FreeBlock(std.kp* t, std.lp* _Ptr, ulong _Count)
	{
	  Module1.dww((void*)_Ptr, _Count, 24UL);
	}

	/// <summary>
	/// Asks dwv for _Count nodes of 24 bytes; hint and nil are ignored.
	/// </summary>
	internal static unsafe std.lp* AllocateBlock(std.kp* t, ulong _Count, void* hint, std._Nil nil)
	{
	  return (std.lp*)dwv(_Count, 24UL, true);
	}

	internal static unsafe std.lp* AllocateBlock(std.kp* t, ulong _Count)
	{
	  return (std.lp*)dwv(_Count, 24UL, true);
	}

	internal static unsafe std.kp* PassThrough(std.kp* t, std.kp* _Right)
	{
	  return t;
	}

	internal static unsafe std.kp* PassThrough2(std.kp* t, std.kp* _Right)
	{
	  return t;
	}

	internal static unsafe std.kp* PassThrough3(std.kp* t, std.kp* _Right)
	{
	  return t;
	}

	[SpecialName]
	internal static unsafe std.kp* Assign(std.kp* t, std.kp* _Right)
	{
	  return t;
	}

	internal static unsafe std.kp* Assign(std.kp* t)
	{
	  return t;
	}

	internal static unsafe std.lp* PassThrough(std.kp* t, std.lp* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.lp* PassThrough2(std.kp* t, std.lp* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.kp* PassThrough(std.kp* t, std.kp* result, std._Nil nil)
	{
	  return result;
	}

	internal static unsafe ulong MaxSize(std.ko* t)
	{
	  return 768614336404564650UL;
	}

	/// <summary>
	/// Same 24-byte node request to dwv as the std.kp allocator.
	/// </summary>
	internal static unsafe std.lp* AllocateBlock(std.ko* t, ulong _Count, void* hint)
	{
	  return (std.lp*)dwv(_Count, 24UL, true);
	}

	internal static unsafe std.lp* AllocateBlock(std.ko* t, ulong _Count)
	{
	  return (std.lp*)dwv(_Count, 24UL, true);
	}

	internal static unsafe void FreeBlock(std.ko* t, std.lp* _Ptr, ulong _Count)
	{
	  Module1.dww((void*)_Ptr, _Count, 24UL);
	}

	[SpecialName]
	internal static unsafe std.ko* Assign(std.ko* t, std.ko* source)
	{
	  return t;
	}

	internal static unsafe std.ko* Assign(std.ko* t)
	{
	  return t;
	}

	internal static unsafe std.lp* PassThrough(std.ko* t, std.lp* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.lp* PassThrough2(std.ko* t, std.lp* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.lp** AsNodeSlot2(std.lp* _Pnode)
	{
	  return (std.lp**)_Pnode;
	}

	/// <summary>
	/// Orders keys by their addresses read as unsigned 64-bit values, so 0x8000000000000000 sorts
	/// after 0x10 instead of counting as negative; t is not read.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsLess(std.km* t, IOcfSelectable** _Left, IOcfSelectable** _Right)
	{
	  return (ulong)*(long*)_Left < (ulong)*(long*)_Right;
	}

	internal static unsafe std.lp* PassThrough(std.lp* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.lp* PassThrough2(std.lp* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.ka* PassThrough(std.ka* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.ka* GetBegin(std.lo* t)
	{
	  return *(std.ka**)t;
	}

	internal static unsafe std.ka* PassThrough2(std.ka* _Val)
	{
	  return _Val;
	}

	internal static unsafe std.kw* PassThrough2(std.kw* t, std.kw* _Al)
	{
	  return t;
	}

	internal static unsafe ulong MaxSize(std.kw* _Al)
	{
	  return 2305843009213693951UL;
	}

	internal static unsafe std.ka* AllocateBlock(std.kw* _Al, ulong _Count, void* hint)
	{
	  return (std.ka*)dwv(_Count, 8UL, true);
	}

	internal static unsafe std.kv* PassThrough2(std.kv* t, std.kv* _Al)
	{
	  return t;
	}

	internal static unsafe ulong MaxSize2(std.kv* _Al)
	{
	  return 2305843009213693951UL;
	}

	internal static unsafe std.ka* AllocateBlock2(std.kv* _Al, ulong _Count, void* hint)
	{
	  return (std.ka*)dwv(_Count, 8UL, true);
	}

	/// <summary>
	/// Compares the element pointers stored in the two iterators, so iterators differ exactly when
	/// they sit at different addresses.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsDifferent(std.kf* t, std.kf* _Right)
	{
	  return *(long*)t != *(long*)_Right;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool AreEqual(std.kf* t, std.kf* _Right)
	{
	  return *(long*)t == *(long*)_Right;
	}

	internal static unsafe std.ka* GetHandle(std.kf* t)
	{
	  return *(std.ka**)t;
	}

	/// <summary>
	/// Stores _Parg as the iterator's position; _Pvector is not recorded, so nothing here ties the
	/// iterator to a container.
	/// </summary>
	internal static unsafe std.kf* SetHandle(std.kf* t, std.ka* _Parg, std._Container_base0* _Pvector)
	{
	  *(std.ka**)t = _Parg;
	  return t;
	}

	internal static unsafe std.ka* GetHandle(std.kg* t)
	{
	  return *(std.ka**)t;
	}

	internal static unsafe std.kg* SetHandle(std.kg* t, std.ka* _Parg, std._Container_base0* _Pvector)
	{
	  *(std.ka**)t = _Parg;
	  return t;
	}

	/// <summary>
	/// Loads the IOcfSelectable slot address stored at offset 0 of t.
	/// </summary>
	internal static unsafe IOcfSelectable** GetSlot(std.ke* t)
	{
	  return *(IOcfSelectable***)t;
	}

	[SpecialName]
	internal static unsafe std.lk* Assign(std.lk* t, std.lk* source)
	{
	  return t;
	}

	internal static unsafe std.lk* Assign(std.lk* t)
	{
	  return t;
	}

	internal static unsafe std.ko* PassThrough2(std.ko* t, std.ko* _Al)
	{
	  return t;
	}

	internal static unsafe ulong MaxSize2(std.ko* _Al)
	{
	  return 768614336404564650UL;
	}

	internal static unsafe std.lp* AllocateBlock2(std.ko* _Al, ulong _Count, void* hint)
	{
	  return (std.lp*)dwv(_Count, 24UL, true);
	}

	/// <summary>
	/// Stores _Pnode as the position at offset 0; _Plist is ignored.
	/// </summary>
	internal static unsafe std.lt* SetNode(std.lt* t, std.lp* _Pnode, std.kn* _Plist)
	{
	  *(std.lp**)t = _Pnode;
	  return t;
	}

	/// <summary>
	/// Loads the std.lp node pointer held at offset 0 of the iterator.
	/// </summary>
	internal static unsafe std.lp* GetNode(std.ka* t)
	{
	  return *(std.lp**)t;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsDifferent(std.ka* t, std.ka* _Right)
	{
	  return *(long*)t != *(long*)_Right;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool AreEqual(std.ka* t, std.ka* _Right)
	{
	  return *(long*)t == *(long*)_Right;
	}

	/// <summary>
	/// Loads the node pointer stored in t and adds 16, giving the address of the last 8 bytes of a
	/// 24-byte node; a node at 0x3000 gives 0x3010. The result points inside the node, so it is
	/// only usable while the node has not been released through FreeNode.
	/// </summary>
	internal static unsafe IOcfSelectable** GetHeaderSlot(std.ka* t)
	{
	  return (IOcfSelectable**)(*(long*)t + 16L);
	}
}
