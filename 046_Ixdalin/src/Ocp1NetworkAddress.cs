/*
 * Declares an opaque 52-byte network address struct; CopyValue and ReleaseValue pass their
 * pointers straight to the native copy and release functions for network addresses.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[NativeCppClass, StructLayout(LayoutKind.Sequential, Size = 52), UnsafeValueType]
internal struct Ocp1NetworkAddress
{

    [SpecialName]
    public static unsafe void CopyValue(Ocp1NetworkAddress* destination, Ocp1NetworkAddress* source)
    {
        NativeMethods.CopyNetworkAddress(destination, source);
    }

    [SpecialName]
    public static unsafe void ReleaseValue(Ocp1NetworkAddress* value)
    {
        NativeMethods.ReleaseNetworkAddress(value);
    }
}
