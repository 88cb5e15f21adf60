// Stand-in for the outside OCA controller library (Oca.Occ.DataTypes.Framework / .Management): object numbers,
// session ids, status codes, component versions, device states and model GUIDs.
using System;
using System.Globalization;

namespace Oca.Occ.DataTypes.Framework
{
    /// <summary>OCA object number.</summary>
    public partial struct OcaONo : IEquatable<OcaONo>
    {
        public static readonly OcaONo Invalid = new OcaONo(0);
        public OcaONo(uint value) { Value = value; }
        public uint Value { get; }
        public static implicit operator OcaONo(uint value) => new OcaONo(value);
        public static implicit operator uint(OcaONo value) => value.Value;
        public bool Equals(OcaONo other) => Value == other.Value;
        public override bool Equals(object obj) => obj is OcaONo o && Equals(o);
        public override int GetHashCode() => Value.GetHashCode();
        public override string ToString() => Value.ToString(CultureInfo.InvariantCulture);
    }

    /// <summary>Id of a controller's session with a device.</summary>
    public partial struct OcaSessionID : IEquatable<OcaSessionID>
    {
        public static readonly OcaSessionID Invalid = new OcaSessionID(0);
        public OcaSessionID(ushort value) { Value = value; }
        public ushort Value { get; }
        public static implicit operator OcaSessionID(ushort value) => new OcaSessionID(value);
        public static implicit operator ushort(OcaSessionID value) => value.Value;
        public static bool operator ==(OcaSessionID a, OcaSessionID b) => a.Value == b.Value;
        public static bool operator !=(OcaSessionID a, OcaSessionID b) => a.Value != b.Value;
        public bool Equals(OcaSessionID other) => Value == other.Value;
        public override bool Equals(object obj) => obj is OcaSessionID o && Equals(o);
        public override int GetHashCode() => Value.GetHashCode();
        public override string ToString() => Value.ToString(CultureInfo.InvariantCulture);
    }

    /// <summary>Status of an OCA command.</summary>
    public enum OcaStatus
    {
        OK = 0,
        ProtocolVersionError = 1,
        DeviceError = 2,
        Locked = 3,
        BadFormat = 4,
        BadONo = 5,
        ParameterError = 6,
        ParameterOutOfRange = 7,
        NotImplemented = 8,
        InvalidRequest = 9,
        ProcessingFailed = 10,
        BadMethod = 11,
        PartiallySucceeded = 12,
        Timeout = 13,
        BufferOverflow = 14,
        // Further names the project's callers use for these codes and for controller-side results.
        Ok = OK,
        STATUS_OK = OK,
        OCA_STATUS_OK = OK,
        Unsupported = NotImplemented,
        ERROR = 0x100,
        Busy = 0x101,
        Disconnected = 0x102,
        LOST_CONNECTION = 0x103,
        DEVICE_WRONG_MODE = 0x104,
        STATUS_PENDING = 0x105,
        STATUS_IN_PROGRESS = 0x106,
    }

    /// <summary>Version of one device component.</summary>
    public partial class OcaVersion : IEquatable<OcaVersion>
    {
        public OcaVersion(uint major, uint minor, uint build, Oca.Occ.DataTypes.Management.OcaComponent component)
        {
            Major = major;
            Minor = minor;
            Build = build;
            Component = component;
        }

        public uint Major { get; }
        public uint Minor { get; }
        public uint Build { get; }
        public Oca.Occ.DataTypes.Management.OcaComponent Component { get; }

        public bool Equals(OcaVersion other) => other != null && Major == other.Major && Minor == other.Minor && Build == other.Build && Component == other.Component;
        public override bool Equals(object obj) => Equals(obj as OcaVersion);
        public override int GetHashCode() => (int)(Major * 397 ^ Minor * 31 ^ Build) ^ (int)Component;
        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", Major, Minor, Build);
    }
}

namespace Oca.Occ.DataTypes.Management
{
    /// <summary>Device component a version or an image belongs to.</summary>
    public enum OcaComponent : ushort
    {
        BootLoader = 0,
        MainApplication = 1,
        Gateware = 2,
    }

    /// <summary>Device state bits.</summary>
    [Flags]
    public enum OcaDeviceState : uint
    {
        None = 0,
        Operational = 1,
        Disabled = 2,
        Error = 4,
        Initializing = 8,
        Updating = 16,
        UpdateFailed = 32,
        // Further state names the project's callers test for.
        Unknown = 0x40,
        Init = 0x80,
        InitInProgress = 0x100,
        NoFirmware = 0x200,
        MissingFirmware = 0x400,
        ReadyForUpload = 0x800,
        ReadyForHostProcessorUpdate = 0x1000,
        UploadInProgress = 0x2000,
        UpdatePrerequisites = 0x4000,
        UpdateInProgress = 0x8000,
        Init1 = 0x10000,
        Init2 = 0x20000,
        Running = Operational,
        PoweredUp = Operational,
        PowerSave = Disabled,
        InBootloader = Initializing,
        Emergency = Error,
        HasDuplicateNwPriAddr = Error,
        HasDuplicateNwSecAddr = Error,
    }

    /// <summary>Model GUID: reserved byte, 3-byte manufacturer code, 4-byte model code.</summary>
    public partial struct OcaModelGUID : IEquatable<OcaModelGUID>
    {
        public OcaModelGUID(ulong value) { Value = value; }
        public OcaModelGUID(OcaUint64 value) { Value = value.Value; }
        public ulong Value { get; }
        public uint MfrCodeAsUInt32 => (uint)(Value >> 32) & 0xFFFFFF;
        public uint ModelCodeAsUInt32 => (uint)Value;
        public ulong ToUint64() => Value;
        public bool Equals(OcaModelGUID other) => Value == other.Value;
        public override bool Equals(object obj) => obj is OcaModelGUID o && Equals(o);
        public override int GetHashCode() => Value.GetHashCode();
        public override string ToString() => Value.ToString("X16", CultureInfo.InvariantCulture);
    }
}
