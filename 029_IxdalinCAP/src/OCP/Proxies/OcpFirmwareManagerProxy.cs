/*
 * Firmware-manager proxy that exposes the steps of a host processor image update. Each method
 * forwards this proxy's session ID or a request handle to the interop layer. All but the last cast
 * the native result to OcpStatus; the last returns a bool.
 */
using Ixdalin.CAP.OCP.Data;

using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Ixdalin.CAP.OCP.Proxies
{
	public partial class OcpFirmwareManagerProxy : OcpManagerProxy
	{
		#region Dispose
		[HandleProcessCorruptedStateExceptions]
		protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			// Holds no resources of its own, so both paths only defer to the base Dispose.
			if (disposing)
			{
				try
				{
				}
				finally
				{
					base.Dispose(true);
				}
			}
			else
			{
				try
				{
				}
				finally
				{
					base.Dispose(false);
				}
			}
		}
		#endregion

		#region FirmwareManager interface

		// Processor updates
		public OcpStatus BeginHostProcessorImageUpdate()
		{
			return (OcpStatus)Interop.Interop.StartHostProcessorImageUpdate(SessionID.op_Implicit());
		}

		public OcpStatus EndAddHostProcessorImageData(UInt32 handle)
		{
			return (OcpStatus)Interop.Interop.EndSendHostProcessorImageData(handle);
		}

		public OcpStatus EndVerifyHostProcessorImage(UInt32 handle)
		{
			return (OcpStatus)Interop.Interop.EndVerifyHostProcessorImage(handle);
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public bool EndHostProcessorImageUpdate()
		{
			return Interop.Interop.AbortHostProcessorImageUpdate(SessionID.op_Implicit());
		}

		#endregion
	}
}
