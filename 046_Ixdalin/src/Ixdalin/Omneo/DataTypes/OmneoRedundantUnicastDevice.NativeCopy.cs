/*
 * Adds to OmneoRedundantUnicastDevice the native-side members: a private constructor copies a
 * native device record by reading its virtual and two device address strings and passing them to
 * the three-string constructor. The three getters read those strings back from the owned record.
 * The finalizer calls Dispose(false), and ReleaseNative tears the record down.
 */
namespace Ixdalin.Omneo.DataTypes
{
    using Oca.Occ.DataTypes;

    /// <summary>
    /// The members of OmneoRedundantUnicastDevice that no copy holds.
    /// </summary>
    public sealed partial class OmneoRedundantUnicastDevice
    {
        /// <summary>
        /// Wraps a copy of a native device record, so this object owns its own native storage.
        /// </summary>
        private unsafe OmneoRedundantUnicastDevice(global::Natives.OmneoRedundantUnicastDevice* value)
            : this(NativeModule.GetString(value->m_virtualIpAddress), NativeModule.GetString(value->m_deviceIpAddress1), NativeModule.GetString(value->m_deviceIpAddress2))
        {
        }

        ~OmneoRedundantUnicastDevice()
        {
            Dispose(false);
        }

        public unsafe OcaString VirtualIpAddress
        {
            get
            {
                OcaString result = NativeModule.GetString(m_native->m_virtualIpAddress);
                // Keeps this object reachable until GetString has finished reading m_native, so
                // the finalizer cannot free the record mid-read.
                System.GC.KeepAlive(this);
                return result;
            }
        }

        public unsafe OcaString DeviceIpAddress1
        {
            get
            {
                OcaString result = NativeModule.GetString(m_native->m_deviceIpAddress1);
                System.GC.KeepAlive(this);
                return result;
            }
        }

        public unsafe OcaString DeviceIpAddress2
        {
            get
            {
                OcaString result = NativeModule.GetString(m_native->m_deviceIpAddress2);
                System.GC.KeepAlive(this);
                return result;
            }
        }

        private unsafe void ReleaseNative()
        {
            if (m_native != null)
            {
                // The record is destroyed before its storage is freed, while the memory is still
                // valid. Nulling the pointer afterwards makes a second call do nothing.
                NativeMethods.DestroyRedundantUnicastDevice(m_native);
                NativeMethods.FreeNative(m_native);
                m_native = null;
            }
        }
    }
}
