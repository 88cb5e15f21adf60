using System;
using System.Collections.Generic;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace Ixdalin.Windows.Native
{
    public static class IPRoutingTableHelper
    {
        public static IPRoutingTableResult AddIPAddress(IPAddress address, IPAddress ipMask, 
            NetworkInterface adapter, out IntPtr nteContext)
        {
            var result = IPRoutingTableResult.NoError;
            nteContext = IntPtr.Zero;
            // A null adapter, or one without IPv4 properties, skips the native call and returns
            // NoError with a zero context.
            if (adapter != null && adapter.GetIPProperties() != null
                && adapter.GetIPProperties().GetIPv4Properties() != null)
            {
                result = AddIPAddress(address, ipMask,
                    adapter.GetIPProperties().GetIPv4Properties().Index, out nteContext);
            }
            return result;
        }

        public static IPRoutingTableResult AddIPAddress(IPAddress address, IPAddress ipMask,
            int adapterIndex, out IntPtr nteContext)
        {
            var result = IPRoutingTableResult.NoError;
            nteContext = IntPtr.Zero;
            // Only IPv4 address and mask reach the native call. Any other family skips it and
            // still reports NoError with a zero context.
            if (address.AddressFamily == AddressFamily.InterNetwork
                && ipMask.AddressFamily == AddressFamily.InterNetwork)
            {
                IntPtr nteInstance = IntPtr.Zero;
                // The returned context is the only handle DeleteIPAddress accepts later, so
                // callers must keep it. The instance value is not used after the call.
                uint lResult = NativeMethods.AddIPAddress(IPAddressToUInt32(address),
                    IPAddressToUInt32(ipMask), adapterIndex, out nteContext, out nteInstance);
                // The native status code maps straight onto the enum. A code with no named member
                // still casts, just without a name.
                result = (IPRoutingTableResult)lResult;
            }
            return result;
        }

        /// <summary>
        /// The context must come from an earlier AddIPAddress call. Addresses added by AddIPAddress
        /// stay configured after the process exits until they are deleted.
        /// </summary>
        public static IPRoutingTableResult DeleteIPAddress(IntPtr nteContext)
        {
            var result = IPRoutingTableResult.NoError;
            // The native status is returned as is; the result is not checked here.
            uint lResult = NativeMethods.DeleteIPAddress(nteContext);
            result = (IPRoutingTableResult)lResult;
            return result;
        }

        /// <summary>
        /// Return a subnet and subnet mask to address all possible networks.
        /// </summary>
        /// <remarks>
        /// Failsafe network 169.254.0.0/16 network class B prefix
        /// </remarks>
        public static bool GetFreeIPv4PrivateSubnet(IPAddress localAddress, out IPAddress firstAddress,
            out IPAddress subnetMask)
        {
            var result = false;
            firstAddress = null;
            subnetMask = null;
            if (localAddress != null)
            {
                // Once a local address is given, the result stays true unless every candidate
                // range is already taken.
                result = true;
                var localAddressBytes = localAddress.GetAddressBytes();
                var ips = new List<IPAddress>();
                // Collect every IPv4 unicast address on every adapter, so the chosen range avoids
                // all of them, not only the target adapter.
                foreach (var adapter in NetworkInterface.GetAllNetworkInterfaces())
                {
                    if (adapter.Supports(NetworkInterfaceComponent.IPv4))
                    {
                        var ipproperties = adapter.GetIPProperties();
                        if (ipproperties != null &&
                            ipproperties.UnicastAddresses != null)
                        {
                            foreach (var mIPAddressInformation
                                in ipproperties.UnicastAddresses)
                            {
                                if (mIPAddressInformation != null &&
                                    mIPAddressInformation.Address != null &&
                                    AddressFamily.InterNetwork ==
                                    mIPAddressInformation.Address.AddressFamily)
                                {
                                    ips.Add(mIPAddressInformation.Address);
                                }
                            }
                        }
                    }
                }

                // Each flag starts as usable and is cleared when a local address already falls in
                // that range. The checks below then pick the first range still free, in the order
                // failsafe, 10/8, 172.16/12, 192.168/16.
                bool useFailsafeAddress = true;
                bool useClassA = true;
                bool useClassB = true;
                bool useClassC = true;

                foreach (var ip in ips)
                {
                    var ipBytes = ip.GetAddressBytes();
                    if (IsOwnFailsafeRange(ip))
                    {
                        // address is already in the failsafe range
                        useFailsafeAddress = false;
                    }
                    else if (ipBytes[0] == 10)
                    {
                        // class A network 10.0.0.0 already in use
                        useClassA = false;
                    }
                    else if (ipBytes[0] == 172 && ipBytes[1] >= 16 && ipBytes[1] <= 31)
                    {
                        // class B network 172.16.0.0 to 172.31.255.255 already in use
                        useClassB = false;
                    }
                    else if (ipBytes[0] == 192 && ipBytes[1] == 168)
                    {
                        // class C network 192.168.0.0 already in use
                        useClassC = false;
                    }
                }

                if (useFailsafeAddress)
                {
                    var firstAddressBytes = new byte[] { 169, 254, 255, 0 };
                    firstAddressBytes[3] = localAddressBytes[3];
                    firstAddress = new IPAddress(firstAddressBytes);
                    subnetMask = new IPAddress(new byte[] { 255, 255, 255, 0 });
                }
                else if (useClassA)
                {
                    var firstAddressBytes = new byte[] { 10, 0, 0, 0 };
                    firstAddressBytes[2] = localAddressBytes[2];
                    firstAddressBytes[3] = localAddressBytes[3];
                    firstAddress = new IPAddress(firstAddressBytes);
                    subnetMask = new IPAddress(new byte[] { 255, 0, 0, 0 });
                }
                else if (useClassB)
                {
                    var firstAddressBytes = new byte[] { 172, 16, 0, 0 };
                    firstAddressBytes[2] = localAddressBytes[2];
                    firstAddressBytes[3] = localAddressBytes[3];
                    firstAddress = new IPAddress(firstAddressBytes);
                    subnetMask = new IPAddress(new byte[] { 255, 240, 0, 0 });
                }
                else if (useClassC)
                {
                    var firstAddressBytes = new byte[] { 192, 168, 0, 0 };
                    firstAddressBytes[2] = localAddressBytes[2];
                    firstAddressBytes[3] = localAddressBytes[3];
                    firstAddress = new IPAddress(firstAddressBytes);
                    subnetMask = new IPAddress(new byte[] { 255, 255, 0, 0 });
                }
                else
                {
                    // First address and mask stay null when this returns false.
                    result = false;
                    // no private address space available
                }
            }
            return result;
        }

        public static bool IsOwnFailsafeRange(IPAddress address)
        {
            // A null address throws here, so callers must pass a non-null address.
            var bytes = address.GetAddressBytes();
            return bytes[0] == 169 && bytes[1] == 254 && bytes[2] == 255;
        }

        private static UInt32 IPAddressToUInt32(IPAddress address)
        {
            UInt32 result = 0;
            var addressBytes = address.GetAddressBytes();
            for (int i = 0; i < addressBytes.Length; ++i)
            {
                result += (UInt32)addressBytes[i] << (i * 8);
            }
            return result;
        }

        /// <summary>
        /// iphlpapi.dll native functions
        /// </summary>
        /// <remarks>
        /// declared here only for internal use.
        /// </remarks>
        private static class NativeMethods
        {
            /// <summary>
            /// Adds an IP address to the specified interface.
            /// </summary>
            /// <remarks>
            /// The IP addresses registered with AddIPAddress remain configured on the system even 
            /// after the application that called AddIPAddress, and all applications which might 
            /// reference the specified address, have terminated. This means that multiple instances
            /// of an application calling AddIPAddress with a specific IP address is a probable 
            /// scenario. To handle this PI, call AddIPAddress with each specific IP address no 
            /// more than once; reference counting is not performed for additional address 
            /// specifications. The IP addresses registered with other APIs, such as 
            /// CreateUnicastIpAddressEntry, are not registered with AddIPAddress. A client can 
            /// determine if a specified IP address is registered with AddIPAddress by calling 
            /// GetUnicastIpAddressTable and verifying whether the SkipAsSource flag is set for 
            /// the address entry returned. Addresses added with AddIPAddress are usually deleted 
            /// with DeleteIPAddress. DeleteIPAddress ensures that the IP address is no longer 
            /// active and is removed. When the application using it has stopped, unless the IP 
            /// address is one added through DHCP that supports temporary addresses, the IP 
            /// address will not go away until you delete it using the DeleteIPAddress function. 
            /// Your application must clean up by deleting the IP address when its termination 
            /// routine is called.
            /// </remarks>
            /// <see cref="http://technet.microsoft.com/en-us/library/d7c49c0f-5c6c-4f56-8ef2-520b40f8cf40"/>
            /// <see cref="http://msdn.microsoft.com/en-us/library/windows/desktop/aa813637%28v=vs.85%29.aspx"/>
            [DllImport("iphlpapi.dll", SetLastError = true)]
            public static extern uint AddIPAddress(UInt32 address, UInt32 ipMask, 
                int ifIndex, out IntPtr nteContext, out IntPtr nteInstance);

            /// <summary>
            /// Deletes an IP address that was added by AddIPAddress.
            /// </summary>
            /// <returns>NO_ERROR if the call succeeds, or ERROR_NOT_SUPPORTED</returns>
            /// <remarks>
            /// The IP addresses registered with AddIPAddress can be removed with DeleteIPAddress.
            /// The IP addresses registered with other APIs such as CreateUnicastIpAddressEntry are
            /// not removed with DeleteIPAddress.
            /// </remarks>
            /// <see cref="http://msdn.microsoft.com/en-us/library/windows/desktop/aa366075%28v=vs.85%29.aspx"/>
            /// <see cref="http://technet.microsoft.com/en-us/library/d7c49c0f-5c6c-4f56-8ef2-520b40f8cf40"/>
            [DllImport("iphlpapi.dll", SetLastError = true)]
            public static extern uint DeleteIPAddress(IntPtr nteContext);
        }
    }
}
