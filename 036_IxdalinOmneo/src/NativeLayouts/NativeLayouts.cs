using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace NativeLayouts
{
    [StructLayout(LayoutKind.Sequential, Size = 216)]
    [UnsafeValueType]
    [NativeCppClass]
    internal struct NativeBlock216A
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 16)]
    [NativeCppClass]
    internal struct NativeBlock16A
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 200)]
    [UnsafeValueType]
    [NativeCppClass]
    internal struct NativeBlock200A
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 56)]
    [NativeCppClass]
    internal struct NativeBlock56A
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part01
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 216)]
    [NativeCppClass]
    [UnsafeValueType]
    internal struct NativeBlock216B
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 200)]
    [UnsafeValueType]
    [NativeCppClass]
    internal struct NativeBlock200B
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct range_error
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part01
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part02
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part03
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part04
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part05
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part06
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part07
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part08
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part09
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part10
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part11
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part12
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part13
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part14
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part15
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part16
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part17
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part18
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part19
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part20
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct runtime_error
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 40)]
    [NativeCppClass]
    internal struct system_error
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part21
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part22
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part23
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct NativeBlock8Part24
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct underflow_error
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part05
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part06
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part07
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part08
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part09
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part10
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part11
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part12
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part13
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part14
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part15
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part16
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part17
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part18
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part19
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part20
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part21
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part22
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part23
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part24
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part25
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part26
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part27
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part28
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part29
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part30
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part31
    {
        private long data;
    }


    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct NativeBlock24Part32
    {
        private long data;
    }
}
