/*
 * Declares an opaque 16-byte native value; CopyValue and ReleaseValue pass their pointers straight
 * to native copy and release functions.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size = 16), CLSCompliant(false), NativeCppClass]
public struct NativeValue
{
    [SpecialName]
    public static unsafe void CopyValue(NativeValue* destination, NativeValue* source)
    {
        NativeMethods.CopyNativeValue(destination, source);
    }

    [SpecialName]
    public static unsafe void ReleaseValue(NativeValue* value)
    {
        NativeMethods.ReleaseNativeValue(value);
    }
}
