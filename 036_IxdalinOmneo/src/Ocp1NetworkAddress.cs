/*
 * Gives a native network address a fixed 32-byte sequential layout holding one Int64 field.
 * Copying goes to Module1.nyx and destruction to Module1.nyy.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size = 32)]
[NativeCppClass]
unsafe struct Ocp1NetworkAddress
{
    private Int64 m_storage;
	public static void CopyFrom(Ocp1NetworkAddress* destination, Ocp1NetworkAddress* source) { Module1.nyx(destination, source); }
	public static void Destroy(Ocp1NetworkAddress* address) { Module1.nyy(address); }
    
}
