// Stand-in for the native half of Ixdalin.Dalrenex.Windows (013): the device-side interfaces of the Dalrenex
// firmware and time managers (omnideviceinterface / ocaapplicationinterface) that the managed managers release.
namespace omnideviceinterface.omnihostinterface
{
    /// <summary>Native firmware manager interface of the local device: created on first use, released on destroy.</summary>
    internal static class FirmwareManagerInterface
    {
        internal static bool Created = true;

        internal static void Destroy() { Created = false; }
    }
}

namespace ocaapplicationinterface.internalinterface
{
    /// <summary>Native device time interface of the local device.</summary>
    internal static class DeviceTimeInterface
    {
        internal static bool Created = true;

        internal static void Destroy() { Created = false; }
    }
}

internal static class Module1
{
    /// <summary>Releases the native firmware manager.</summary>
    public static void DestroyFirmwareManagerInterface() { omnideviceinterface.omnihostinterface.FirmwareManagerInterface.Destroy(); }

    /// <summary>Releases the native device time manager.</summary>
    public static void DestroyDeviceTimeInterface() { ocaapplicationinterface.internalinterface.DeviceTimeInterface.Destroy(); }
}
