/*
 * Exposes the device manager object of a session as typed getters: each passes the session ID to
 * an interop function and casts the numeric result to OcpStatus. Some getters reshape the raw
 * value: the serial number is parsed as hexadecimal, MAC bytes become a PhysicalAddress, and the
 * IP string is wrapped in a network configuration. With registerEvents the constructor creates a
 * native state-changed handler, which DestroyNativeObject deletes.
 */
using Ixdalin.CAP.OCP.Data;

using System;
using System.Net.NetworkInformation;

namespace Ixdalin.CAP.OCP.Proxies
{
	public partial class OcpDeviceManagerProxy
	{
		/// <summary>
		/// Device manager (ONo 1) of the session's device; with registerEvents its state changes raise StateChanged.
		/// </summary>
		public unsafe OcpDeviceManagerProxy(SessionID sessionID, bool registerEvents = false)
			: base(sessionID, (OcpONo)DEVICE_MANAGER_ONO, registerEvents, registerEvents)
		{
			if (registerEvents)
			{
				// The native handler is built around OnStateChanged and attached through
				// SetEventHandler, so state-change events from this object reach this instance.
				m_eventHandler = Interop.Interop.CreateStateChangedHandler(OnStateChanged);
				SetEventHandler((global::OcpRootProxy.EventHandler*)m_eventHandler);
			}
		}

		public OcpStatus GetState(out OcpDeviceState state)
		{
			Byte value;
			OcpStatus status = (OcpStatus)Interop.Interop.GetState(SessionID.op_Implicit(), out value);
			// The byte is cast without a range check, so a value such as 20 comes through as an
			// unnamed OcpDeviceState.
			state = (OcpDeviceState)value;
			return status;
		}

		public OcpStatus GetSerialNumber(out UInt64 serialNumber)
		{
			string serial;
			OcpStatus status = (OcpStatus)Interop.Interop.GetSerialNumber(SessionID.op_Implicit(), out serial);
			// The serial is read as hex: "1A2B" gives 6699. A parse failure on an OK call turns
			// the status into BadFormat, and serialNumber stays 0 whenever the status is not OK.
			serialNumber = 0;
			if (OcpStatus.OK == status && !UInt64.TryParse(serial, System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, out serialNumber))
			{
				status = OcpStatus.BadFormat;
			}
			return status;
		}

		public OcpStatus GetNodeName(out string name)
		{
			return (OcpStatus)Interop.Interop.GetNodeName(SessionID.op_Implicit(), out name);
		}

		public OcpStatus GetUserInventoryCode(out string inventoryCode)
		{
			return (OcpStatus)Interop.Interop.GetUserInventoryCode(SessionID.op_Implicit(), out inventoryCode);
		}

		public OcpStatus GetRole(out string role)
		{
			return (OcpStatus)Interop.Interop.GetRole(SessionID.op_Implicit(), out role);
		}

		public OcpStatus GetModelID(out UInt32 modelID)
		{
			return (OcpStatus)Interop.Interop.GetModelID(SessionID.op_Implicit(), out modelID);
		}

		public OcpStatus GetMACAddress(out PhysicalAddress macAddress)
		{
			Byte[] mac;
			OcpStatus status = (OcpStatus)Interop.Interop.GetMACAddress(SessionID.op_Implicit(), out mac);
			// A null byte array yields PhysicalAddress.None instead of null, so the out value is
			// non-null whatever the status.
			macAddress = null != mac ? new PhysicalAddress(mac) : PhysicalAddress.None;
			return status;
		}

		public OcpStatus GetNetworkConfigurationEx(out Data.OcpNetworkConfigurationEx configuration)
		{
			string ip;
			OcpStatus status = (OcpStatus)Interop.Interop.GetIPAddress(SessionID.op_Implicit(), out ip);
			// A null IP string becomes empty, so a configuration object is built even when the
			// call fails.
			configuration = new Data.OcpNetworkConfigurationEx(ip ?? string.Empty);
			return status;
		}

		private unsafe void DestroyNativeObject()
		{
			if (null != m_eventHandler)
			{
				// Nulling the pointer after deletion makes a repeated call do nothing.
				Interop.Interop.DeleteStateChangedHandler(m_eventHandler);
				m_eventHandler = null;
			}
		}

		private const UInt32 DEVICE_MANAGER_ONO = 1;
	}
}
