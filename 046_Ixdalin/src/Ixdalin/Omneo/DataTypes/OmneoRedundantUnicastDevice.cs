/*
 * Wraps a natively allocated redundant unicast device record, built from one virtual IP address
 * and two device addresses, in a sealed managed class. Both constructors allocate a native block,
 * run the native constructor on it with the raw pointers of the three OcaString values, and store
 * the result in m_native. Equality, hashing and serialization then work either through that
 * pointer or through the three address properties. GetObjectData writes the addresses under fixed
 * keys and the protected constructor reads them back under the same keys, so the two sets of key
 * names must stay in step.
 */
namespace Ixdalin.Omneo.DataTypes
{
    using Oca.Occ.DataTypes;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.ExceptionServices;
    using System.Runtime.InteropServices;
    using System.Runtime.Serialization;

    [Serializable]
    public sealed partial class OmneoRedundantUnicastDevice : ISerializable
    {
        /// <summary>
        /// Deserialization constructor that rebuilds the native record from the three OcaString
        /// values that GetObjectData stored.
        /// </summary>
        protected unsafe OmneoRedundantUnicastDevice(SerializationInfo info, StreamingContext context)
        {
            global::Natives.OmneoRedundantUnicastDevice* native;

            OcaString virtualIpAddress = (OcaString)info.GetValue("VirtualIpAddress", typeof(OcaString));
            OcaString deviceAddress1 = (OcaString)info.GetValue("DeviceAddress1", typeof(OcaString));
            OcaString deviceAddress2 = (OcaString)info.GetValue("DeviceAddress2", typeof(OcaString));

            // The block is 100 bytes, the same stride RedundantUnicastDeviceConverter uses to step
            // through a native device list.
            native = (global::Natives.OmneoRedundantUnicastDevice*)NativeMethods.AllocateNative(100u);
            try
            {
                // If allocation returned null, the native constructor is skipped and m_native ends
                // up null; otherwise m_native takes the pointer the native constructor returns.
                native = (null != native) ? NativeMethods.ConstructRedundantUnicastDevice(native, (global::OcaString*)virtualIpAddress.op_Implicit(), (global::OcaString*)deviceAddress1.op_Implicit(), (global::OcaString*)deviceAddress2.op_Implicit()) : null;
            }
            catch
            {
                // Frees the raw block when the native constructor throws, then rethrows the same
                // exception, so the caller still sees the failure.
                NativeMethods.FreeNative(native);

                throw;
            }
            m_native = native;
        }

        public unsafe OmneoRedundantUnicastDevice(OcaString virtualIpAddress, OcaString deviceIpAddress1, OcaString deviceIpAddress2)
        {
            global::Natives.OmneoRedundantUnicastDevice* native;

            // All three addresses are required, and they are checked before allocating, so a null
            // argument throws before any native memory is taken.
            if (null == ((object) virtualIpAddress))
            {
                throw new ArgumentNullException("virtualIpAddress");
            }

            if (null == ((object) deviceIpAddress1))
            {
                throw new ArgumentNullException("deviceIpAddress1");
            }

            if (null == ((object) deviceIpAddress2))
            {
                throw new ArgumentNullException("deviceIpAddress2");
            }  

            native = (global::Natives.OmneoRedundantUnicastDevice*)NativeMethods.AllocateNative(100u);
            try
            {
                native = (null != native) ? NativeMethods.ConstructRedundantUnicastDevice(native, (global::OcaString*)virtualIpAddress.op_Implicit(), (global::OcaString*)deviceIpAddress1.op_Implicit(), (global::OcaString*)deviceIpAddress2.op_Implicit()) : null;
            }
            catch
            {
                NativeMethods.FreeNative(native);

                throw;
            }
            m_native = native;
            // Keeps the three wrappers reachable until the native constructor has finished reading
            // their raw pointers, so the collector cannot reclaim them during the call.
            GC.KeepAlive(virtualIpAddress);
            GC.KeepAlive(deviceIpAddress1); 
            GC.KeepAlive(deviceIpAddress2);    
        }
         
        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(Object obj)
        {
            bool bRetVal = false;
            // Returns false for null or for any object that is not an OmneoRedundantUnicastDevice;
            // otherwise defers to operator ==, which compares the native records.
            OmneoRedundantUnicastDevice rhs = obj as OmneoRedundantUnicastDevice;

            bRetVal = ((null != rhs) ? true : false);
            if (bRetVal)
            {
                bRetVal = (this == rhs);
            }
            return bRetVal;
        }

        public sealed override int GetHashCode()
        {
            // XOR is symmetric, so swapping the two device addresses gives the same hash.
            return VirtualIpAddress.GetHashCode() ^ (DeviceIpAddress1.GetHashCode() ^ DeviceIpAddress2.GetHashCode());
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("VirtualIpAddress", VirtualIpAddress);
            info.AddValue("DeviceAddress1", DeviceIpAddress1);
            info.AddValue("DeviceAddress2", DeviceIpAddress2);
        }

        [SpecialName]
        public unsafe global::Natives.OmneoRedundantUnicastDevice* op_Implicit()
        {
            // Hands out the raw native pointer; the caller must keep this object alive while it
            // uses the pointer.
            return (global::Natives.OmneoRedundantUnicastDevice*)m_native;
        }

        public static unsafe explicit operator OmneoRedundantUnicastDevice(global::Natives.OmneoRedundantUnicastDevice *value)
        {
            return new OmneoRedundantUnicastDevice(value);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe static bool operator ==(OmneoRedundantUnicastDevice lhs, OmneoRedundantUnicastDevice rhs)
        {
            bool bRetVal = false;
            // Two null references are equal and a null paired with a non-null is not; two non-null
            // instances are compared by RedundantUnicastDevicesEqual on their native records.
            if (null != ((object) lhs))
            {
                if (null != ((object) rhs))
                {
                    bRetVal = NativeMethods.RedundantUnicastDevicesEqual(lhs.Native, rhs.Native);
                }
            }
            else
            {
                bRetVal = ((null == ((object) rhs)) ? true : false);
            }
            // Keeps both operands alive until the native comparison has returned.
            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);
            return bRetVal;
        }
         
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator !=(OmneoRedundantUnicastDevice lhs, OmneoRedundantUnicastDevice rhs)
        {
            return !(lhs == rhs);
        }        

        protected unsafe  global::Natives.OmneoRedundantUnicastDevice* Native
        {
            get
            {
                return (global::Natives.OmneoRedundantUnicastDevice*)m_native;
            }
        }
        
        [HandleProcessCorruptedStateExceptions]
        protected void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Calls ReleaseNative only when disposing is false; with disposing true this method
            // does nothing.
            if (!(disposing))
            {
                ReleaseNative();
            }
        }
        
        /// <summary>
        /// Native record held by this instance, set by the constructors and read through Native and
        /// op_Implicit.
        /// </summary>
        private unsafe global::Natives.OmneoRedundantUnicastDevice *m_native;
    }
}
