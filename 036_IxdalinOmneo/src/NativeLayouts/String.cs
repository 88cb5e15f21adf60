/*
 * Declares two opaque native handle layouts for interop; both CopyFrom methods have empty bodies
 * and change nothing.
 */
namespace NativeLayouts
{
using System.Runtime.CompilerServices;


[NativeCppClass]
unsafe struct NativeBufferHandle
{
	public static void CopyFrom(NativeBufferHandle* destination, NativeBufferHandle* source) { }
}

[NativeCppClass]
unsafe struct NativeIteratorHandle
{
	public static void CopyFrom(NativeIteratorHandle* destination, NativeIteratorHandle* source) { }
}



}
