// Stand-in for the native (C++) half of Ixdalin.Omneo.OmneoOcp1Network (part 036): the native OMNEO OCP.1 network
// object of this host (its settings, current device type and IP logging target).
using System;
using System.Runtime.InteropServices;

namespace Natives
{
    /// <summary>Native status codes (same values as Oca.Occ.DataTypes.Framework.OcaStatus).</summary>
    public enum OcaStatus : byte
    {
        OK = 0,
        BadFormat = 4,
        ParameterOutOfRange = 7,
    }

    /// <summary>Native device type (same values as Ixdalin.Omneo.DataTypes.OmneoDeviceType).</summary>
    public enum OmneoDeviceType : byte
    {
        Undefined = 0,
    }

    /// <summary>Native OMNEO OCP.1 network: the native OCP.1 network first, then the OMNEO settings.</summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct OmneoOcp1Network
    {
        public global::Ocp1Network m_base;
        public uint m_objectNumber;
        public bool m_lockable;
        public bool m_option;
        public int m_interfaceCount;
        public int m_failsafeDirectoryCount;
        public OmneoDeviceType m_currentDeviceType;
        public byte m_ipLogLevel;
        public IntPtr m_ipLogAddress;
    }

    internal static unsafe class Methods
    {
        internal static OmneoOcp1Network* newOmneoOcp1Network()
        {
            OmneoOcp1Network* p = (OmneoOcp1Network*)Marshal.AllocHGlobal(sizeof(OmneoOcp1Network));
            *p = default(OmneoOcp1Network);
            return p;
        }

        internal static void ctorOmneoOcp1Network(OmneoOcp1Network* self, uint objectNumber, bool lockable, int interfaceCount, int failsafeDirectoryCount, bool option, OmneoDeviceType deviceType)
        {
            self->m_objectNumber = objectNumber;
            self->m_lockable = lockable;
            self->m_interfaceCount = interfaceCount;
            self->m_failsafeDirectoryCount = failsafeDirectoryCount;
            self->m_option = option;
            self->m_currentDeviceType = deviceType;
        }

        internal static void deleteOmneoOcp1Network(OmneoOcp1Network* self)
        {
            if (self != null)
            {
                Marshal.FreeHGlobal((IntPtr)self);
            }
        }

        /// <summary>Sets where the network sends its IP log (a null address switches it off).</summary>
        internal static OcaStatus methodOmneoOcp1Network_ConfigureIPLogging(OmneoOcp1Network* self, byte logLevel, global::Ocp1NetworkAddress* address)
        {
            self->m_ipLogLevel = logLevel;
            self->m_ipLogAddress = (IntPtr)address;
            return OcaStatus.OK;
        }

        internal static OcaStatus methodOmneoOcp1Network_SetCurrentDeviceType(OmneoOcp1Network* self, OmneoDeviceType deviceType)
        {
            self->m_currentDeviceType = deviceType;
            return OcaStatus.OK;
        }
    }
}

// Namespace of the outside OCA library's OCP.1 remote control classes: OmneoOcp1Network.cs imports it and uses
// none of its types, so the stand-in declares it empty.
namespace Oca.Ocp1.RemoteControlClasses
{
}
