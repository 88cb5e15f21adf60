using Ixdalin.CAP.OCP.Data;

using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;

namespace Ixdalin.CAP.OCP.Proxies
{
	public partial class OcpFirmwareManagerProxy
	{
		/// <summary>
		/// Firmware manager (ONo 3) of the session's device.
		/// </summary>
		public OcpFirmwareManagerProxy(SessionID sessionID, bool registerEvents = false)
			: base(sessionID, (OcpONo)FIRMWARE_MANAGER_ONO, registerEvents, registerEvents)
		{
		}

		public unsafe OcpStatus GetComponentVersions(out ReadOnlyCollection<Data.OcpVersion> versions)
		{
			global::OcpVersion[] native;
			OcpStatus status = (OcpStatus)Interop.Interop.GetComponentVersions(SessionID.op_Implicit(), out native);
			versions = new ReadOnlyCollection<Data.OcpVersion>(native.Select(v => new Data.OcpVersion(v)).ToList());
			return status;
		}

		/// <summary>
		/// Sends one packet of the host processor image; the answer comes through ResponseReceived with the handle.
		/// </summary>
		[return: MarshalAs(UnmanagedType.U1)]
		public bool BeginAddHostProcessorImageData(UInt32 packetNumber, Byte[] data, out UInt32 handle, IntPtr context = default(IntPtr))
		{
			return Interop.Interop.BeginSendHostProcessorImageData(SessionID.op_Implicit(), packetNumber, data, context, out handle);
		}

		/// <summary>
		/// Has the device check the received image against the CRC; the answer comes through ResponseReceived.
		/// </summary>
		[return: MarshalAs(UnmanagedType.U1)]
		public bool BeginVerifyHostProcessorImage(UInt32 crc, out UInt32 handle, IntPtr context = default(IntPtr))
		{
			return Interop.Interop.BeginVerifyHostProcessorImage(SessionID.op_Implicit(), crc, context, out handle);
		}

		/// <summary>
		/// Has the device fetch a CAP module image by TFTP from the server endpoint and install it.
		/// </summary>
		public OcpStatus BeginCAPModuleUpdate(IPEndPoint tftpServer, string fileName)
		{
			if (null == tftpServer || string.IsNullOrEmpty(fileName))
			{
				return OcpStatus.BadFormat;
			}
			return (OcpStatus)Interop.Interop.BeginCAPModuleUpdate(SessionID.op_Implicit(), tftpServer.Address.ToString(), (UInt16)tftpServer.Port, fileName);
		}

		private const UInt32 FIRMWARE_MANAGER_ONO = 3;
	}
}
