/*
 * Holds static runtime support for a mixed managed and native module. It has helpers that
 * construct and destroy 24-byte native nodes, queries on the recorded DllMain reason, and the
 * module's load and unload sequence. Loading stores an error message in a GCHandle slot before
 * each step, so a failure throws ModuleLoadException with the message of the step that failed.
 * OnDomainUnload and HandleUnloadFailure decrement the bda count that LoadModule increments, then
 * run the app-exit callbacks. Exit callbacks live in HGlobal arrays whose begin and end pointers
 * are kept encoded. _atexit_helper appends to them under a Monitor lock on the object ggx returns,
 * growing the array when full.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;
using std;
using b;

internal partial class Module1
{
	/// <summary>
	/// Set to 1 through Interlocked.Exchange in OnDomainUnload, so the unload work runs once until
	/// ResetUnloadSignal clears it.
	/// </summary>
	[FixedAddressValueType]
	internal static int unloadSignal = 0;
	[FixedAddressValueType]
	internal static Progress.State initState = default(Progress.State);
	[FixedAddressValueType]
	internal static bool unloadRegistered = false;
	[FixedAddressValueType]
	internal static Progress.State registrationState = default(Progress.State);
	/// <summary>
	/// OnDomainUnload acts only while this is nonzero; ResetUnloadEnabled sets it back to 0.
	/// </summary>
	[FixedAddressValueType]
	internal static int unloadEventsEnabled = 0;
	[FixedAddressValueType]
	internal static Progress.State loadState = default(Progress.State);
	[FixedAddressValueType]
	internal static Progress.State unloadState = default(Progress.State);
	/// <summary>
	/// These are the capacity in entries and the encoded begin and end pointers of the app-domain
	/// exit list. _initatexit_app_domain creates that list with 32 slots.
	/// </summary>
	[FixedAddressValueType]
	internal static uint __exit_list_size_app_domain = 0;
	[FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitbegin_app_domain = (delegate*<void>*)null;
	[FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitend_app_domain = (delegate*<void>*)null;
	/// <summary>
	/// GetManagedValue turns a non-null value back into a GCHandle, and SetManagedValue clears it
	/// before calling ggw.
	/// </summary>
	[FixedAddressValueType]
	internal static unsafe void* managedValueHandle = null;
	/// <summary>
	/// Nesting count for BeginExitList and EndLockScope. EnsureManagedValue restarts it at 0 when
	/// it creates a new lock object, and DecrementLockDepth calls ggy when it returns to 0.
	/// </summary>
	[FixedAddressValueType]
	internal static int lockDepth = 0;
	/// <summary>
	/// A pointer stored through EncodePointer must go back through DecodePointer before use, which
	/// _atexit_helper does for both ends of an exit list.
	/// </summary>
	[DllImport("KERNEL32.dll", EntryPoint = "DecodePointer"), ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success), SuppressUnmanagedCodeSecurity, SecurityCritical()]
	public static extern unsafe void* DecodePointer(void* Ptr);
	[DllImport("KERNEL32.dll", EntryPoint = "EncodePointer"), ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success), SuppressUnmanagedCodeSecurity, SecurityCritical()]
	public static extern unsafe void* EncodePointer(void* Ptr);
	[DllImport("", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl, EntryPoint = "", SetLastError = true), MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
	internal extern static unsafe void delete(void* p0);
	[DllImport("", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl, EntryPoint = "", SetLastError = true), MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
	internal extern static void _cexit();

	/// <summary>
	/// Forwards to gey with a fresh _Nonscalar_ptr_iterator_tag and a zero argument, returning
	/// gey's result.
	/// </summary>
	internal static unsafe NativeNode* CopyConstructRange(NativeNode* _First, NativeNode* _Last, NativeNode* _Dest, NativeAllocator* _Al)
	{
		_Nonscalar_ptr_iterator_tag tag = new _Nonscalar_ptr_iterator_tag();
		return gey(_First, _Last, _Dest, _Al, 0, tag);
	}

	internal static unsafe _Nonscalar_ptr_iterator_tag DefaultIteratorTag(NativeNode* first, NativeNode* last)
	{
		_Nonscalar_ptr_iterator_tag tag = new _Nonscalar_ptr_iterator_tag();
		return tag;
	}
	
	/// <summary>
	/// Calls gby(node, true, 0) on each 24-byte node from _First up to but not including _Last.
	/// _Last must be reachable from _First in 24-byte steps. An empty range does nothing, and a
	/// 72-byte range visits three nodes.
	/// </summary>
	internal static unsafe void DestroyRange(NativeNode* _First, NativeNode* _Last, NativeAllocator* _Al, _Nonscalar_ptr_iterator_tag tag)
	{
		if (_First != _Last)
		{
			do
			{
				gby(_First, true, (uint)0);
				_First = (NativeNode*)((byte*)_First + 24);
			} while (_First != _Last);
		}
	}

	/// <summary>
	/// A null _Ptr is a no-op. Otherwise the int fields at offsets 16 and 20 are zeroed before gby
	/// and gbw run. If either of those calls throws, the finally passes the node to the
	/// two-argument delete.
	/// </summary>
	internal static unsafe void ConstructNode(NativeAllocatorRef* allocator, NativeNode* _Ptr, NativeNode* _V0)
	{
		NativeNode* original = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			*(int*)((byte*)_Ptr + 16) = 0;
			*(int*)((byte*)_Ptr + 20) = 0;
			gby(_Ptr, false, (uint)0);
			gbw(_Ptr, _V0);
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)original, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Copies 4 bytes from _V0 into the slot at _Ptr; a null _Ptr does nothing.
	/// </summary>
	internal static unsafe void ConstructPointerSlot(NativeSlotAllocator* allocator, sbyte** _Ptr, sbyte** _V0)
	{
		sbyte** original = _Ptr;
		bool constructed = false;
		try
		{
			if (_Ptr == null)
			{
				constructed = true;
				return;
			}
			*(int*)_Ptr = *(int*)_V0;
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				delete((void*)original, (void*)_Ptr);
			}
		}
	}

	/// <summary>
	/// Does nothing: slots written by ConstructPointerSlot hold plain 4-byte values.
	/// </summary>
	internal static unsafe void ReleasePointerSlot(NativeSlotAllocator* allocator, sbyte** _Ptr)
	{
	}

	internal static unsafe NativeNode* NullNode(NativeNode* node)
	{
		return null;
	}
	
	internal static unsafe void DestroyNode(NativeAllocator* allocator, NativeNode* node)
	{
		gby(node, true, (uint)0);
	}
	
	internal static unsafe void ReleaseNode(NativeAllocatorRef* allocator, NativeNode* node)
	{
		gby(node, true, (uint)0);
	}
	
	internal static unsafe void ReleaseBlock(NativeAllocatorRef* allocator, NativeNode* node)
	{
		gby(node, true, (uint)0);
	}
	
	/// <summary>
	/// Always runs gby on node, and bit 0 of flags decides whether the memory is also deleted.
	/// Flags 1 frees it and flags 2 does not. node is returned either way.
	/// </summary>
	internal static unsafe void* DestroyAndFree(NativeNode* node, uint flags)
	{
		gby(node, true, (uint)0);
		if ((flags & 1) != 0)
		{
			delete((void*)node);
		}
		return (void*)node;
	}
	
	/// <summary>
	/// uint.MaxValue marks that no DllMain reason has been recorded.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)] internal static bool HasDllMainReason()
	{
		return __native_dllmain_reason != uint.MaxValue;
	}
	
	/// <summary>
	/// In the Windows DllMain convention, reason 1 is process attach and 0 is process detach. The
	/// nested conditionals reduce to a plain equality test.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)] internal static bool IsProcessAttach()
	{
		return ((((((__native_dllmain_reason == 1) ? 1 : 0)) != 0) == false) ? 0 : 1) != 0;
	}
	
	[return: MarshalAs(UnmanagedType.U1)] internal static bool IsProcessDetach()
	{
		return ((((((__native_dllmain_reason == 0) ? 1 : 0)) != 0) == false) ? 0 : 1) != 0;
	}
	
	/// <summary>
	/// True for the unset marker uint.MaxValue or for any other reason besides attach (1) and
	/// detach (0), such as 2 or 3.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)] internal static bool IsDllMainReasonUnknown()
	{
		if (__native_dllmain_reason == uint.MaxValue)
		{
			return true;
		}
		return __native_dllmain_reason != 1 && __native_dllmain_reason != 0;
	}

	/// <summary>
	/// Carries both the original load failure and the exception raised while cleaning up after it.
	/// </summary>
	internal static void ThrowHandlerFailure(Exception innerException, Exception nestedException)
	{
		throw new ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", innerException, nestedException);
	}

	internal static void ThrowLoadFailure(string errorMessage)
	{
		throw new ModuleLoadException(errorMessage);
	}

	internal static void ThrowLoadFailure(string errorMessage, Exception innerException)
	{
		throw new ModuleLoadException(errorMessage, innerException);
	}

	internal static void RegisterUnloadHandler(EventHandler handler)
	{
		ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
	}

	/// <summary>
	/// Reads the native GUID layout in machine byte order: a 4-byte field, 2-byte fields at offsets
	/// 4 and 6, then single bytes at offsets 8 through 15.
	/// </summary>
	[SecuritySafeCritical]
	internal static unsafe Guid ToGuid(_GUID* guid)
	{
		byte* bytes = (byte*)guid;
		Guid result = new Guid((uint)(*(int*)bytes), *(ushort*)(bytes + 4), *(ushort*)(bytes + 6), *(bytes + 8), *(bytes + 9), *(bytes + 10), *(bytes + 11), *(bytes + 12), *(bytes + 13), *(bytes + 14), *(bytes + 15));
		return result;
	}

	[SecuritySafeCritical]
	internal static unsafe int KeepCookieAlive(void* cookie)
	{
		GC.KeepAlive(int.MaxValue);
		return 0;
	}

	/// <summary>
	/// True if gfo() holds and bcx is false, or if gfp() holds, bcz is false and the native startup
	/// state is still 0.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)] [SecuritySafeCritical]
	internal static bool IsStartupPending()
	{
		return (gfo() && !bcx) || (gfp() && !bcz && (int)__native_startup_state == 0);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsInitialized()
	{
		return bcy;
	}
	
	internal static void ResetUnloadEnabled()
	{
		unloadEventsEnabled = 0;
	}
	
	internal static void ResetUnloadSignal()
	{
		unloadSignal = 0;
	}
	
	internal static void ResetUnloadRegistered()
	{
		unloadRegistered = false;
	}
	
	internal static void ResetLoadState()
	{
		loadState = default(Progress.State);
	}
	
	internal static void ResetRegistrationState()
	{
		registrationState = default(Progress.State);
	}
	
	internal static void ResetUnloadState()
	{
		unloadState = default(Progress.State);
	}
	
	internal static void ResetInitState()
	{
		initState = default(Progress.State);
	}

	/// <summary>
	/// Records this step's message in the slot before gfs runs, so a failure during gfs can be
	/// reported with it.
	/// </summary>
	[SecurityCritical]
	internal static unsafe void InitializeDefaultDomain(LanguageSupport* languageSupport)
	{
		SetHandleTarget((NativeHandleSlot*)languageSupport, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
		gfs();
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe void RegisterUnloadEvents(LanguageSupport* languageSupport)
	{
		SetHandleTarget((NativeHandleSlot*)languageSupport, "The C++ module failed to load during registration for the unload events.\n");
		RegisterUnloadHandler(new EventHandler(OnDomainUnload));
	}

	[SecurityCritical]
	internal static void RunAppExit()
	{
		_app_exit_callback();
	}

	/// <summary>
	/// Runs the exit callbacks and clears bcx. If bdi is set, it also runs _cexit and resets the
	/// native startup state and bdi. bcz is cleared last. The cookie argument is not read.
	/// </summary>
	[SecurityCritical]
	internal static unsafe int RunExitCallbacks(void* cookie)
	{
		_exit_callback();
		bcx = false;
		if (bdi)
		{
			_cexit();
			__native_startup_state = default(__enative_startup_state);
			bdi = false;
		}
		bcz = false;
		return 0;
	}

	/// <summary>
	/// The Exchange lets only the first caller after unloadSignal was cleared do the work. If that
	/// caller brings bda to 0, it also runs ggj after the app-exit callbacks.
	/// </summary>
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success), PrePrepareMethod, SecurityCritical]
	internal static void OnDomainUnload(object source, EventArgs arguments)
	{
		if (unloadEventsEnabled != 0 && Interlocked.Exchange(ref unloadSignal, 1) == 0)
		{
			bool lastUnload = Interlocked.Decrement(ref bda) == 0;
			RunAppExit();
			if (lastUnload)
			{
				ggj();
			}
		}
	}

	/// <summary>
	/// Undoes the bda increment LoadModule made. An exception raised while doing so is combined
	/// with the original one by ThrowHandlerFailure.
	/// </summary>
	[DebuggerStepThrough, SecurityCritical, ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static unsafe void HandleUnloadFailure(LanguageSupport* languageSupport, Exception innerException)
	{
		try
		{
			bool lastUnload = Interlocked.Decrement(ref bda) == 0;
			RunAppExit();
			if (lastUnload)
			{
				ggj();
			}
		}
		catch (Exception nestedException)
		{
			ThrowHandlerFailure(innerException, nestedException);
		}
	}

	[SecurityCritical]
	internal static unsafe LanguageSupport* AllocateHandle(LanguageSupport* languageSupport)
	{
		AllocateGcHandle((NativeHandleSlot*)languageSupport);
		return languageSupport;
	}

	[SecurityCritical]
	internal static unsafe void FreeHandle(LanguageSupport* languageSupport)
	{
		FreeGcHandle((NativeHandleSlot*)languageSupport);
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static unsafe void LoadModule(LanguageSupport* languageSupport)
	{
		bool sharedLibraryFailedToLoadFlagWasSetSuccessfully = false;
		RuntimeHelpers.PrepareConstrainedRegions();
		try
		{
			SetHandleTarget((NativeHandleSlot*)languageSupport, "The C++ module failed to load.\n");
			// The increment runs in the finally of an empty try, prepared as a constrained region,
			// so a thread abort cannot separate it from setting the flag.
			RuntimeHelpers.PrepareConstrainedRegions();
			try
			{
			}
			finally
			{
				Interlocked.Increment(ref bda);
				sharedLibraryFailedToLoadFlagWasSetSuccessfully = true;
			}
			ggg(languageSupport);
		}
		catch (Exception innerException)
		{
			// bda is rolled back only if it was incremented. The rethrow then uses the last
			// message recorded in the slot, which is the one set above if ggg throws before
			// another step records its own.
			if (sharedLibraryFailedToLoadFlagWasSetSuccessfully)
			{
				HandleUnloadFailure(languageSupport, innerException);
			}
			ThrowLoadFailure(GetHandleTarget((NativeHandleSlot*)languageSupport), innerException);
		}
	}

	/// <summary>
	/// Allocates a GCHandle with no target and stores it as a 32-bit int in the slot's first 4
	/// bytes. SetHandleTarget, GetHandleTarget and FreeGcHandle read it back from there.
	/// </summary>
	[DebuggerStepThrough, SecuritySafeCritical]
	internal static unsafe NativeHandleSlot* AllocateGcHandle(NativeHandleSlot* slot)
	{
		IntPtr handle = GCHandle.ToIntPtr(GCHandle.Alloc(null));
		*(int*)slot = handle.ToInt32();
		return slot;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe void FreeGcHandle(NativeHandleSlot* slot)
	{
		// The slot is zeroed after the handle is freed.
		GCHandle handle = GCHandle.FromIntPtr(new IntPtr(*(int*)slot));
		handle.Free();
		*(int*)slot = 0;
	}

	[DebuggerStepThrough, SecurityCritical]
	internal static unsafe NativeHandleSlot* SetHandleTarget(NativeHandleSlot* slot, string errorMessage)
	{
		GCHandle handle = GCHandle.FromIntPtr(new IntPtr(*(int*)slot));
		handle.Target = errorMessage;
		return slot;
	}

	[SecuritySafeCritical]
	internal static unsafe string GetHandleTarget(NativeHandleSlot* slot)
	{
		GCHandle handle = GCHandle.FromIntPtr(new IntPtr(*(int*)slot));
		// Throws InvalidCastException if the target is not a string; a target never set yields
		// null.
		string errorMessage = (string)handle.Target;
		return errorMessage;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe ValueType GetManagedValue()
	{
		// Returns the GCHandle struct itself, boxed as ValueType, not its target; returns null
		// when no handle is stored.
		if (managedValueHandle != null)
		{
			IntPtr handle = new IntPtr(managedValueHandle);
			return (ValueType)GCHandle.FromIntPtr(handle);
		}
		return null;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe void SetManagedValue(object value)
	{
		managedValueHandle = null;
		ggw(value);
	}

	[SecuritySafeCritical]
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool HasManagedValue()
	{
		return ggx() != null;
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void EnsureManagedValue()
	{
		// A fresh lock object is created only when none exists, and lockDepth restarts at 0 before
		// the increment. The first call leaves a depth of 1, and a nested call raises it to 2.
		if (!HasManagedValue())
		{
			SetManagedValue(new object());
			lockDepth = 0;
		}
		lockDepth = lockDepth + 1;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static void DecrementLockDepth()
	{
		// Pairs with EnsureManagedValue; when the count falls back to 0, ggy runs.
		lockDepth = lockDepth - 1;
		if (lockDepth == 0)
		{
			ggy();
		}
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void EnterLock()
	{
		Monitor.Enter(ggx());
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static void ExitLock()
	{
		Monitor.Exit(ggx());
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool TryEnterLock()
	{
		// The Monitor is taken only if a lock object exists, and the result tells the caller
		// whether it must exit later.
		bool locked = false;
		if (HasManagedValue())
		{
			EnterLock();
			locked = true;
		}
		return locked;
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool TryExitLock()
	{
		bool locked = false;
		if (HasManagedValue())
		{
			ExitLock();
			locked = true;
		}
		return locked;
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool BeginExitList()
	{
		EnsureManagedValue();
		return HasManagedValue();
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static void EndLockScope()
	{
		DecrementLockDepth();
	}

	/// <summary>
	/// Appends func to an exit list whose begin and end pointers are stored encoded. Returns 0 if
	/// func was appended. Returns -1 for a null func, a missing lock object, or an
	/// OutOfMemoryException.
	/// </summary>
	[SecurityCritical]
	internal static unsafe int _atexit_helper(delegate*<void> func, uint* __pexit_list_size, delegate*<void>** __ponexitend_e, delegate*<void>** __ponexitbegin_e)
	{
		bool @lock = true;
		delegate*<void>* exit_list = null;
		delegate*<void>* exit_limit = null;
		delegate*<void> added = null;
		int result;

		if (func == null)
		{
			return -1;
		}
		if (TryEnterLock() == @lock)
		{
			try
			{
				exit_list = (delegate*<void>*)DecodePointer((void*)*__ponexitbegin_e);
				exit_limit = (delegate*<void>*)DecodePointer((void*)*__ponexitend_e);
				int usedBytes = (int)((byte*)exit_limit - (byte*)exit_list);
				// Growth starts once the stored entry count, usedBytes divided by 4, reaches the
				// capacity.
				if (*__pexit_list_size - 1u < ((uint)usedBytes >> 2))
				{
					try
					{
						uint currentBytes = *__pexit_list_size * 4;
						// The list grows by its current size in bytes, capped at 2048 bytes (512
						// entries). For example, 32 entries (128 bytes) become 64, and 1024
						// entries grow by 512 to 1536.
						uint growBytes = currentBytes < 2048u ? currentBytes : 2048u;
						IntPtr newptr = Marshal.ReAllocHGlobal(new IntPtr((void*)exit_list), new IntPtr((int)(currentBytes + growBytes)));
						exit_limit = (delegate*<void>*)((byte*)newptr.ToPointer() + usedBytes);
						exit_list = (delegate*<void>*)newptr.ToPointer();
						uint size = *__pexit_list_size;
						uint growEntries = 512u < size ? 512u : size;
						*__pexit_list_size = size + growEntries;
					}
					catch (OutOfMemoryException)
					{
						// If the larger reallocation fails, this retries with room for just two
						// more entries (8 bytes). If that also fails, the outer catch leaves added
						// null and the result is -1.
						IntPtr newptr = Marshal.ReAllocHGlobal(new IntPtr((void*)exit_list), new IntPtr((int)(*__pexit_list_size * 4 + 8)));
						exit_limit = (delegate*<void>*)((byte*)newptr.ToPointer() + usedBytes);
						exit_list = (delegate*<void>*)newptr.ToPointer();
						*__pexit_list_size = *__pexit_list_size + 2;
					}
				}
				*(int*)exit_limit = (int)(void*)func;
				// Each entry is 4 bytes: func was written at the old end, so the end pointer moves
				// forward by 4.
				exit_limit = (delegate*<void>*)((byte*)exit_limit + 4);
				added = func;
				*__ponexitbegin_e = (delegate*<void>*)EncodePointer((void*)exit_list);
				*__ponexitend_e = (delegate*<void>*)EncodePointer((void*)exit_limit);
			}
			catch (OutOfMemoryException)
			{
			}
			finally
			{
				// Runs on every path, so the Monitor taken by TryEnterLock is released even when
				// allocation fails.
				TryExitLock();
			}
		}
		if (added == null)
		{
			result = -1;
		}
		else
		{
			result = 0;
		}
		return result;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe int _initatexit_m()
	{
		bool locked = true;
		int result = 0;
		// Creates a 128-byte block of 32 four-byte entries, with begin and end both at its start,
		// and returns 1. Returns 0 if no lock object exists.
		if (BeginExitList() == locked)
		{
			IntPtr block = Marshal.AllocHGlobal(128);
			bdn = (delegate*<void>*)EncodePointer(block.ToPointer());
			bdo = bdn;
			bdm = 32;
			result = 1;
		}
		return result;
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static unsafe int _initatexit_app_domain()
	{
		bool locked = true;
		// Unlike _initatexit_m, this returns 1 even when no list was created.
		if (BeginExitList() == locked)
		{
			IntPtr block = Marshal.AllocHGlobal(128);
			__onexitbegin_app_domain = (delegate*<void>*)EncodePointer(block.ToPointer());
			__onexitend_app_domain = __onexitbegin_app_domain;
			__exit_list_size_app_domain = 32;
		}
		return 1;
	}

	[DebuggerStepThrough]
	internal static ModuleHandle GetThisModuleHandle()
	{
		return typeof(ThisModule).Module.ModuleHandle;
	}

	/// <summary>
	/// Treats the pointer value as a metadata method token in this module and returns the native
	/// entry point of the method that token names.
	/// </summary>
	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe delegate*<void*> ResolveFunctionPointer(delegate*<void*> methodToken)
	{
		ModuleHandle moduleHandle = GetThisModuleHandle();
		RuntimeMethodHandle methodHandle = moduleHandle.ResolveMethodHandle((int)(void*)methodToken);
		IntPtr functionPointer = methodHandle.GetFunctionPointer();
		return (delegate*<void*>)functionPointer.ToPointer();
	}
}
