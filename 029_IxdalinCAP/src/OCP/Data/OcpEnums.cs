using System;

namespace Ixdalin.CAP.OCP.Data
{
	/// <summary>
	/// Status of an OCP command. The callers name some codes in several ways; those names share one value.
	/// </summary>
	public enum OcpStatus
	{
		OK = 0,
		Ok = OK,
		OCP_STATUS_OK = OK,
		ProtocolVersionError = 1,
		DeviceError = 2,
		ERROR = DeviceError,
		Locked = 3,
		BadFormat = 4,
		BadONo = 5,
		ParameterError = 6,
		ParameterOutOfRange = 7,
		NotImplemented = 8,
		Unsupported = NotImplemented,
		InvalidRequest = 9,
		ProcessingFailed = 10,
		BadMethod = 11,
		PartiallySucceeded = 12,
		Timeout = 13,
		ResponseTimedOut = Timeout,
		BufferOverflow = 14,
		WrongDeviceMode = 15,
		NotReady = 16,
		BadSense = 17,
		OCP_STATUS_PENDING = 0x100,
		OCP_STATUS_IN_PROGRESS = 0x101,
		Disconnected = 0x102,
		OCP_STATUS_INVALID_HANDLE = 0x107,
	}

	/// <summary>
	/// State of an OCP device as its device manager reports it (a byte on the wire).
	/// </summary>
	public enum OcpDeviceState : byte
	{
		None = 0,
		Unknown = None,
		Operational = 1,
		Idle = Operational,
		DEV_STATUS_OPERATIONAL = Operational,
		DEV_STATUS_RUNNING = Operational,
		Updating = 2,
		UpdateInProgress = Updating,
		UpdateFailed = 3,
		Failsafe = 4,
		DEV_STATUS_BOOTLOADER = Failsafe,
		Error = 5,
		Emergency = Error,
		NoFirmware = 6,
		InitInProgress = 7,
		InitPowerUpInProgress = 8,
		InitSoftwareUpdate = 9,
		UpdatePreRequisites = 10,
		ReadyForHostProcessorUpdate = 11,
		DEV_STATUS_POWER_SAVE = 12,
	}

	/// <summary>
	/// Device component an uploader handles. Each member takes the value of the OmneoComponent of the
	/// same component (the engine matches them by number).
	/// </summary>
	public enum OcpComponent : ushort
	{
		OCP_COMPONENT_FPGA = 4,
		OCP_COMPONENT_MCU = 13,
		HostProcessor = 32,
		OperatingSystemComponent = 33,
		T_OS_AVB_MAC = OperatingSystemComponent,
		OCP_COMPONENT_APPLICATION_PROCESSOR = 34,
		NetworkProcessor = 35,
		AllDevicesViaHTTP = 36,
	}
}
