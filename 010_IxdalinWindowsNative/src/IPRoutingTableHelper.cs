/*
 * Adds and removes IPv4 addresses on local Windows adapters through the native IP Helper library,
 * and picks a private subnet that no local adapter already uses. GetFreeIPv4PrivateSubnet yields a
 * first address and mask that can be passed to AddIPAddress together with an adapter or its IPv4
 * interface index. The context value AddIPAddress returns is what DeleteIPAddress takes to remove
 * that address again. Addresses are packed into 32-bit integers before crossing into native code,
 * and native return codes are cast straight to IPRoutingTableResult.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace Ixdalin.Windows.Native
{
    /// <summary>
    /// Because native results are cast directly to this enum, a code with no member here still
    /// comes back as its plain numeric value.
    /// </summary>
    public enum IPRoutingTableResult
    {
        // Taken from https://docs.microsoft.com/en-us/windows/win32/debug/system-error-codes--0-499-
        NoError = 0,
        AccessDenied = 5,
        IPv4NotSupported = 50,
        AdapterDoesNotExist = 55,
        InvalidParameter = 87,
        IPAddressAlreadyPresentInNetwork = 1221,
        NoAdministratorRights = 740,
        ObjectAlreadyExists = 5010,
        NotSupportedByOS = 8584
    }

    public static class IPRoutingTableHelper
    {
        #region Public Members

        public static IPRoutingTableResult AddIPAddress(IPAddress address, IPAddress ipMask, NetworkInterface adapter, out UInt32 nteContext)
        {
            // When adapter is null or has no IPv4 properties, no native call is made and the
            // method returns NoError with nteContext left at 0.
            IPRoutingTableResult result = IPRoutingTableResult.NoError;
            nteContext = 0;

            if ((adapter != null) && (adapter.GetIPProperties() != null) && (adapter.GetIPProperties().GetIPv4Properties() != null))
            {
                // Index is the adapter's IPv4 interface index, which the other overload forwards
                // unchanged as the native interface index.
                result = AddIPAddress(address, ipMask, adapter.GetIPProperties().GetIPv4Properties().Index, out nteContext);
            }

            return result;
        }

        /// <summary>
        /// https://docs.microsoft.com/en-us/windows/win32/api/iphlpapi/nf-iphlpapi-addipaddress
        /// </summary>
        public static IPRoutingTableResult AddIPAddress(IPAddress address, IPAddress ipMask, int adapterIndex, out UInt32 nteContext)
        {
            IPRoutingTableResult result = IPRoutingTableResult.NoError;
            nteContext = 0;

            // A null or non-IPv4 address or mask skips the native call, so the result is NoError
            // and nteContext stays 0.
            if ((address != null) && (ipMask != null) &&
                (address.AddressFamily == AddressFamily.InterNetwork) && (ipMask.AddressFamily == AddressFamily.InterNetwork))
            {
                UInt32 nteInstance = 0;

                // nteInstance is received but discarded; only nteContext reaches the caller, for a
                // later DeleteIPAddress.
                result = (IPRoutingTableResult)NativeMethods.AddIPAddress(IPAddressToUInt32(address), IPAddressToUInt32(ipMask), (UInt32)adapterIndex, out nteContext, out nteInstance);
            }

            return result;
        }

        /// <summary>
        /// https://docs.microsoft.com/en-us/windows/win32/api/iphlpapi/nf-iphlpapi-deleteipaddress
        /// </summary>
        public static IPRoutingTableResult DeleteIPAddress(UInt32 nteContext)
        {
            // Any native error code is cast unchanged, including ones with no named member.
            return (IPRoutingTableResult)NativeMethods.DeleteIPAddress(nteContext);
        }

        /// <summary>
        /// Gets a new private subnet that is not used by any local IPv4 network adapter
        /// </summary>
        /// <returns>true for success</returns>
        public static bool GetFreeIPv4PrivateSubnet(IPAddress localAddress, out IPAddress firstAddress, out IPAddress subnetMask)
        {
            bool success = false;
            firstAddress = null;
            subnetMask = null;

            // A null localAddress gives false with both outputs null. Otherwise only the last two
            // bytes of localAddress, or just the last one for the failsafe range, are copied into
            // the chosen address.
            if (localAddress != null)
            {
                success = true;
                byte[] localAddressBytes = localAddress.GetAddressBytes();
                List<IPAddress> addresses = new List<IPAddress>();

                // Gathers the IPv4 unicast addresses of every adapter that supports IPv4, without
                // checking whether the adapter is up.
                foreach (NetworkInterface networkInterface in NetworkInterface.GetAllNetworkInterfaces())
                {
                    if (networkInterface.Supports(NetworkInterfaceComponent.IPv4))
                    {
                        IPInterfaceProperties properties = networkInterface.GetIPProperties();

                        if ((properties != null) && (properties.UnicastAddresses != null))
                        {
                            foreach (UnicastIPAddressInformation unicast in properties.UnicastAddresses)
                            {
                                if ((unicast != null) && (unicast.Address != null) && (AddressFamily.InterNetwork == unicast.Address.AddressFamily))
                                {
                                    addresses.Add(unicast.Address);
                                }
                            }
                        }
                    }
                }

                // Preferred DHCP failsafe range (RFC 3927)
                bool failsafeRangeFree = true;
                // Preferred class A address range (RFC 1918)
                bool classARangeFree = true;
                // Backup class B address range (RFC 1918)
                bool classBRangeFree = true;
                // Last class C address range (RFC 1918)
                bool classCRangeFree = true;

                // A range stays free only if no gathered address falls in it. Because of the
                // else-if chain, each address marks at most one range.
                foreach (IPAddress address in addresses)
                {
                    byte[] testAddressBytes = address.GetAddressBytes();

                    // The test is on the enumerated address, so the link-local choice is
                    // rejected only when some local IPv4 address already lies in 169.254.255.x.
                    if (IsOwnFailsafeRange(address))
                    {
                        // This is a case where a previous call to GetFreeIPv4PrivateSubnet is followed by another call.
                        failsafeRangeFree = false;
                    }
                    else if (testAddressBytes[0] == 10)
                    {
                        // used range is 10.0.0.0 - 10.255.255.255
                        classARangeFree = false;
                    }
                    else if ((testAddressBytes[0] == 172) && (testAddressBytes[1] >= 16) && (testAddressBytes[1] <= 31))
                    {
                        // used range is 172.16.0.0 - 172.31.255.255
                        classBRangeFree = false;
                    }
                    else if ((testAddressBytes[0] == 192) && (testAddressBytes[1] == 168))
                    {
                        // used range is 192.168.0.0 - 192.168.255.255
                        classCRangeFree = false;
                    }
                }

                if (failsafeRangeFree)
                {
                    firstAddress = new IPAddress(new byte[] { 169, 254, 255, localAddressBytes[3] });
                    subnetMask = new IPAddress(new byte[] { 255, 255, 255, 0 });
                }
                else if (classARangeFree)
                {
                    firstAddress = new IPAddress(new byte[] { 10, 0, localAddressBytes[2], localAddressBytes[3] });
                    subnetMask = new IPAddress(new byte[] { 255, 0, 0, 0 });
                }
                else if (classBRangeFree)
                {
                    firstAddress = new IPAddress(new byte[] { 172, 16, localAddressBytes[2], localAddressBytes[3] });
                    subnetMask = new IPAddress(new byte[] { 255, 240, 0, 0 });
                }
                else if (classCRangeFree)
                {
                    firstAddress = new IPAddress(new byte[] { 192, 168, localAddressBytes[2], localAddressBytes[3] });
                    subnetMask = new IPAddress(new byte[] { 255, 255, 0, 0 });
                }
                else
                {
                    // All four ranges are in use, so the method returns false and both outputs
                    // stay null.
                    success = false;
                }
            }

            return success;
        }

        public static bool IsOwnFailsafeRange(IPAddress address)
        {
            if (address == null)
            {
                throw new ArgumentNullException("address");
            }

            if (AddressFamily.InterNetwork != address.AddressFamily)
            {
                throw new ArgumentOutOfRangeException("address", "Only family InterNetwork supported");
            }

            byte[] addressBytes = address.GetAddressBytes();

            return ((addressBytes[0] == 169) && (addressBytes[1] == 254) && (addressBytes[2] == 255));
        }
        #endregion

        #region Private Members
        private static class NativeMethods
        {
            #region Interop

            [DllImport("iphlpapi.dll", SetLastError = true)]
            public static extern uint AddIPAddress(UInt32 address, UInt32 ipMask, UInt32 ifIndex, out UInt32 nteContext, out UInt32 nteInstance);

            [DllImport("iphlpapi.dll", SetLastError = true)]
            public static extern uint DeleteIPAddress(UInt32 nteContext);

            #endregion
        }

        /// <summary>
        /// Converts an IPv4 address in .NET (System.Net.IPAddress) into a UInt32
        /// </summary>
        private static UInt32 IPAddressToUInt32(IPAddress address)
        {
            UInt32 res = 0;
            Byte[] bytes = address.GetAddressBytes();

            for (int i = 0; i < bytes.Length; i++)
            {
                res += (UInt32)bytes[i] << (i * 8);
            }

            return res;
        }
        #endregion
    }
}
