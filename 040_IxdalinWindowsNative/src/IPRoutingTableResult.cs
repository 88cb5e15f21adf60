namespace Ixdalin.Windows.Native
{
    /// <see cref="http://msdn.microsoft.com/en-us/library/windows/desktop/ms681381%28v=vs.85%29.aspx"/>
    public enum IPRoutingTableResult
    {
        /// <summary>
        /// NO_ERROR, The function successfully completed.
        /// </summary>
        NoError = 0x0,

        /// <summary>
        /// ERROR_ACCESS_DENIED, Access is denied.
        /// </summary>
        AccessDenied = 0x5,

        /// <summary>
        /// ERROR_NOT_SUPPORTED, IPv4 is not supported.
        /// </summary>
        IPv4NotSupported = 0x32,

        /// <summary>
        /// ERROR_BAD_NET_NAME, The network adapter specified does not exist.
        /// </summary>
        AdapterDoesNotExist = 0x37,

        /// <summary>
        /// ERROR_INVALID_PARAMETER, One or more parameters are invalid.
        /// </summary>
        InvalidParameter = 0x57,

        /// <summary>
        /// ERROR_DUP_DOMAINNAME, The specified IP address is already 
        /// present on the network.
        /// </summary>
        /// <remarks>
        /// Windows 8 : The specified IP address is already associated 
        /// with a different network interface in the computer.
        /// </remarks>
        IPAddressAlreadyPresentInNetwork = 0x4C5,

        /// <summary>
        /// ERROR_ELEVATION_REQUIRED, The requested operation requires 
        /// elevation.
        /// </summary>
        /// <remarks>
        /// The caller should ensure that it has administrator rights.
        /// </remarks>
        NoAdministratorRights = 0x2E4,

        /// <summary>
        /// ERROR_ALREADY_EXISTS, The object already exists.
        /// </summary>
        /// <remarks>The caller should cease attempting to add the IP address.</remarks>
        ObjectAlreadyExists = 0x1392,

        /// <summary>
        /// ERROR_NOT_SUPPORTED, The network component of the computer does 
        /// not support this function.
        /// </summary>
        /// <remarks>
        /// The caller should cease attempting to add the IP address, or the 
        /// computer does not support adding or deleting IP addresses using 
        /// this function.
        /// </remarks>
        NotSupportedByOS = 0x2188

    }
}
