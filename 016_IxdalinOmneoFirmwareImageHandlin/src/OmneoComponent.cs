namespace Ixdalin.Omneo.DataTypes
{
    /// <summary>
    /// Component of an OMNEO device that a firmware image is for; stored as a UInt16 in .capfw files.
    /// No part holds this enum: the members are the names its users call, numbered in order (the
    /// original values are not known); the components the uploaders handle take their OcpComponent
    /// values, so one value names one component in both enums.
    /// </summary>
    public enum OmneoComponent : ushort
    {
        Undefined = 0,
        MainApplication,
        Gateware,
        Bitstream,
        FPGA,
        Application,
        Bootloader,
        DSP,
        DSPBootloader,
        Fabric,
        eOCP_APP_AMP,
        eOCP_APP_DEVICE,
        DeviceControllerApplication,
        MCU,
        PRIMARY_LOADER,
        PRIMARY_APP,
        BootloaderFw,
        RuntimeFw,
        NoCapFw,
        HostProcessor = 32,
        OperatingSystemComponent = 33,
        ApplicationProcessor = 34,
        NetworkProcessor = 35,
        AllDevicesViaHTTP = 36,
    }
}
