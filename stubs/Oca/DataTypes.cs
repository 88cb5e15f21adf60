// Stand-in for the outside OCA controller library (Oca.Occ.DataTypes): the OCA base data types, value types
// that compare by value and convert to and from their .NET value.
using System;
using System.Linq;

namespace Oca.Occ.DataTypes
{
    [Serializable]
    public partial struct OcaBoolean : IEquatable<OcaBoolean>
    {
        public static readonly OcaBoolean TRUE = new OcaBoolean(true);
        public static readonly OcaBoolean FALSE = new OcaBoolean(false);

        public OcaBoolean(bool value) { Value = value; }

        public bool Value { get; }

        public static implicit operator OcaBoolean(bool value) => new OcaBoolean(value);
        public static implicit operator bool(OcaBoolean value) => value.Value;
        public static bool operator ==(OcaBoolean a, OcaBoolean b) => a.Value == b.Value;
        public static bool operator !=(OcaBoolean a, OcaBoolean b) => a.Value != b.Value;
        public bool Equals(OcaBoolean other) => Value == other.Value;
        public override bool Equals(object obj) => obj is OcaBoolean o && Equals(o);
        public override int GetHashCode() => Value.GetHashCode();
        public override string ToString() => Value.ToString();
    }

    [Serializable]
    public partial struct OcaUint8 : IEquatable<OcaUint8>
    {
        public OcaUint8(byte value) { Value = value; }
        public byte Value { get; }
        public static implicit operator OcaUint8(byte value) => new OcaUint8(value);
        public static implicit operator byte(OcaUint8 value) => value.Value;
        public static bool operator ==(OcaUint8 a, OcaUint8 b) => a.Value == b.Value;
        public static bool operator !=(OcaUint8 a, OcaUint8 b) => a.Value != b.Value;
        public bool Equals(OcaUint8 other) => Value == other.Value;
        public override bool Equals(object obj) => obj is OcaUint8 o && Equals(o);
        public override int GetHashCode() => Value.GetHashCode();
        public override string ToString() => Value.ToString();
    }

    [Serializable]
    public partial struct OcaUint16 : IEquatable<OcaUint16>
    {
        public OcaUint16(ushort value) { Value = value; }
        public ushort Value { get; }
        public static implicit operator OcaUint16(ushort value) => new OcaUint16(value);
        public static implicit operator ushort(OcaUint16 value) => value.Value;
        public static bool operator ==(OcaUint16 a, OcaUint16 b) => a.Value == b.Value;
        public static bool operator !=(OcaUint16 a, OcaUint16 b) => a.Value != b.Value;
        public bool Equals(OcaUint16 other) => Value == other.Value;
        public override bool Equals(object obj) => obj is OcaUint16 o && Equals(o);
        public override int GetHashCode() => Value.GetHashCode();
        public override string ToString() => Value.ToString();
    }

    [Serializable]
    public partial struct OcaUint32 : IEquatable<OcaUint32>
    {
        public OcaUint32(uint value) { Value = value; }
        public uint Value { get; }
        public static implicit operator OcaUint32(uint value) => new OcaUint32(value);
        public static implicit operator uint(OcaUint32 value) => value.Value;
        public static bool operator ==(OcaUint32 a, OcaUint32 b) => a.Value == b.Value;
        public static bool operator !=(OcaUint32 a, OcaUint32 b) => a.Value != b.Value;
        public bool Equals(OcaUint32 other) => Value == other.Value;
        public override bool Equals(object obj) => obj is OcaUint32 o && Equals(o);
        public override int GetHashCode() => Value.GetHashCode();
        public override string ToString() => Value.ToString();
    }

    [Serializable]
    public partial struct OcaUint64 : IEquatable<OcaUint64>
    {
        public OcaUint64(ulong value) { Value = value; }
        public ulong Value { get; }
        public static implicit operator OcaUint64(ulong value) => new OcaUint64(value);
        public static implicit operator ulong(OcaUint64 value) => value.Value;
        public static bool operator ==(OcaUint64 a, OcaUint64 b) => a.Value == b.Value;
        public static bool operator !=(OcaUint64 a, OcaUint64 b) => a.Value != b.Value;
        public bool Equals(OcaUint64 other) => Value == other.Value;
        public override bool Equals(object obj) => obj is OcaUint64 o && Equals(o);
        public override int GetHashCode() => Value.GetHashCode();
        public override string ToString() => Value.ToString();
    }

    /// <summary>OCA string (Unicode text).</summary>
    [Serializable]
    public partial class OcaString : IEquatable<OcaString>
    {
        public OcaString() : this(string.Empty) { }
        public OcaString(string value) { Value = value ?? string.Empty; }
        public string Value { get; }
        public static implicit operator string(OcaString value) => value?.Value;
        public static bool operator ==(OcaString a, OcaString b) => ReferenceEquals(a, b) || (!ReferenceEquals(a, null) && a.Equals(b));
        public static bool operator !=(OcaString a, OcaString b) => !(a == b);
        public bool Equals(OcaString other) => !ReferenceEquals(other, null) && string.Equals(Value, other.Value, StringComparison.Ordinal);
        public override bool Equals(object obj) => Equals(obj as OcaString);
        public override int GetHashCode() => Value.GetHashCode();
        public override string ToString() => Value;

        /// <summary>Native form of the string: an opaque handle to this (immutable) object, valid while it lives.</summary>
        public IntPtr op_Implicit()
        {
            if (m_handle == IntPtr.Zero)
            {
                m_handle = System.Runtime.InteropServices.GCHandle.ToIntPtr(System.Runtime.InteropServices.GCHandle.Alloc(this, System.Runtime.InteropServices.GCHandleType.Weak));
            }
            return m_handle;
        }

        /// <summary>The string a native handle stands for.</summary>
        public static OcaString FromNative(IntPtr handle)
        {
            return handle == IntPtr.Zero ? null : System.Runtime.InteropServices.GCHandle.FromIntPtr(handle).Target as OcaString;
        }

        [NonSerialized]
        private IntPtr m_handle;
    }

    /// <summary>OCA blob of fixed length (e.g. a MAC address).</summary>
    [Serializable]
    public partial class OcaBlobFixedLen : IEquatable<OcaBlobFixedLen>
    {
        private readonly OcaUint8[] m_value;
        public OcaBlobFixedLen(byte[] data) { m_value = (data ?? new byte[0]).Select(b => new OcaUint8(b)).ToArray(); }
        public OcaUint8[] GetValue() => (OcaUint8[])m_value.Clone();
        public bool Equals(OcaBlobFixedLen other) => other != null && m_value.SequenceEqual(other.m_value);
        public override bool Equals(object obj) => Equals(obj as OcaBlobFixedLen);
        public override int GetHashCode() => m_value.Length;
    }

    /// <summary>OCA blob (variable-length byte sequence).</summary>
    public partial class OcaBlob : IEquatable<OcaBlob>
    {
        public OcaBlob() : this(new byte[0]) { }
        public OcaBlob(byte[] data) { Data = data ?? new byte[0]; }
        public OcaBlob(OcaUint8[] data) : this(data?.Select(b => b.Value).ToArray()) { }
        public byte[] Data { get; }
        public int Length => Data.Length;
        public bool Equals(OcaBlob other) => other != null && Data.SequenceEqual(other.Data);
        public override bool Equals(object obj) => Equals(obj as OcaBlob);
        public override int GetHashCode() => Data.Length;
    }
}
