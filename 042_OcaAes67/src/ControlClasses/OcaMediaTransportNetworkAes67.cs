using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using HostInterface;
using Oca.Occ;
using Oca.Occ.ConstructionParameters;
using Oca.Occ.ConstructionParameters.Networks;
using Oca.Occ.ControlClasses.Networks;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Network;
using Oca.Ocp1;
namespace Oca.Aes67.ControlClasses {
    /// <summary>OcaMediaTransportNetworkAes67 class;for use when constructing proxies or classes derived from OcaMediaTransportNetworkAes67</summary>
    public partial class OcaMediaTransportNetworkAes67 : OcaMediaTransportNetwork, IDisposable
    {
        /// <summary>OcaMediaTransportNetworkAes67 default constructor</summary>
        unsafe protected OcaMediaTransportNetworkAes67()
        {
            // The disposed flag and the null pointer are set before any native object is attached,
            // so Destroy and the finalizer see a consistent empty state.
            m_bDisposed = false;
            m_native=null;
        }
        private void Destroy()
        {
            // The flag stops a repeated Dispose from releasing the native object twice.
            if(!m_bDisposed)
            {
                ReleaseNative();
            }
            m_bDisposed = true;
        }
        /// <summary>This is the derived classes finalizer</summary>
        /// <remarks>None</remarks>
        /// <param name="disposing">bool true if called by dispose, false if GC</param>
        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if(disposing)
            {
                Destroy();
            } else
            {
                try
                {
                    ReleaseNative();
                } 
                finally
                {
                    // The base finalizer runs after this one on its own (C# chains finalizers).
                }
            }
        }
        /// <summary>Dispose ...release resources</summary>
        public sealed override void Dispose()
        {
            Dispose(true);
            // After an explicit dispose the finalizer is skipped, so ReleaseNative is not called a
            // second time.
            GC.SuppressFinalize(this);
        }
    }
}
