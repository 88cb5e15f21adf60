using Ocp1Library;
using Oca.Occ.DataTypes;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using System;


namespace Oca.Ocp1
{
    /// <summary>
    /// Values are fixed by the native side; the getter below casts the native value through int, so
    /// a value outside these four is still returned as an unnamed enum value.
    /// </summary>
    public enum Ocp1IPParametersType : byte
    {
        Unknown = 0x00,
        LinkLocal = 0x01,
        Dhcp = 0x02,
        Static = 0x03
    }

    public sealed partial class Ocp1ConnectParameters : Oca.Ocf.OcaConnectParameters
    {
        public Oca.Occ.DataTypes.OcaUint16 Port
        {
            get
            {
                unsafe
                {
                    OcaUint16 __native_result__;
                    // The native pointer is read without a null check, so this getter relies on
                    // the native object still being alive when it runs.
                    __native_result__ = (OcaUint16)Ocp1ConnectParametersAccess.Get_Port(
                        m_native);
                    // Keeps this wrapper reachable until the native call returns, so the finalizer
                    // cannot release m_native while the call is still using it.
                    System.GC.KeepAlive(this);
                    return __native_result__;
                }
            }
        }

        public Oca.HostInterface.Interfaces.SocketNetworkProtocolType SocketNetworkProtocolType
        {
            get
            {
                unsafe
                {
                    SocketNetworkProtocolType __native_result__;
                    __native_result__ = Ocp1ConnectParametersAccess.Get_SocketNetworkProtocolType(
                        m_native);
                    System.GC.KeepAlive(this);
                    return (Oca.HostInterface.Interfaces.SocketNetworkProtocolType)(int)__native_result__;
                }
            }
        }

        public Oca.Occ.DataTypes.OcaBoolean Secure
        {
            get
            {
                unsafe
                {
                    OcaBoolean __native_result__;
                    __native_result__ = (OcaBoolean)Ocp1ConnectParametersAccess.Get_Secure(
                        m_native);
                    System.GC.KeepAlive(this);
                    return __native_result__;
                }
            }
        }

        /// <summary>
        ///   Gets a hash code for this object.
        /// </summary>
        /// <returns>
        ///   A hash value that can be used to uniquely identify the object.
        /// </returns>
        public override int GetHashCode()
        {
            // XOR of all fields plus the base hash; two fields with equal hashes cancel each other
            // out, so collisions are likely but equal objects still hash alike.
            return Port.GetHashCode() ^ Secure.GetHashCode() ^ ((int)this.SocketNetworkProtocolType).GetHashCode() ^ DestinationHostOrIPAddress.GetHashCode()
                ^ ServiceBrowser.GetHashCode() ^ DeviceName.GetHashCode() ^ PskIdentity.GetHashCode() ^ base.GetHashCode();
        }

        ~Ocp1ConnectParameters()
        {
            // Runs only on the finalizer thread, so it must only release native memory and must
            // not touch other managed objects.
            Dispose(false);
        }

        // Disposer called by Finalize().
        [HandleProcessCorruptedStateExceptions]
        protected void Dispose(
            [MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Release all unmanaged objects owned by this class.
            if (!disposing)
            {
                // When is Dispose(false) ever called?  At finalization...
                // and the Finalizer doesn't run while managed callbacks are taking place
                // nor does Finalize() ever run in the middle of a managed-to-native transition.
                // So, we know that at such a time, releasing unmanaged memory is safe here.
                // It is not safe, however, to dispose of any managed/embedded objects.
                OcaOP1ConnectParametersRelease_Wrapper();
            }
        }
    }
}
