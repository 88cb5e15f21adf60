using Oca;
using Oca.Aes67.ControlClasses;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Ixdalin.Omneo
{
    public partial class OmneoMediaTransportNetworkAes67 : OcaMediaTransportNetworkAes67
    {
        [HandleProcessCorruptedStateExceptions]
        protected override unsafe void Dispose(
            [MarshalAs(UnmanagedType.U1)] bool explicitInvocation)
        {
            if(explicitInvocation)
            {
                try
                {
                    disposeUnmanagedResources();
                }
                finally
                {
                    base.Dispose(explicitInvocation);
                }
            }
            else
            {
                try
                {
                    explicit_dispose();
                }
                finally
                {
                    base.Dispose(explicitInvocation);
                }
            }
        }

        private void disposeUnmanagedResources()
        {
            if(!m_bDisposed)
            {
                explicit_dispose();
            }
            m_bDisposed = true;
        }

        protected unsafe OmneoMediaTransportNetworkAes67()
        {
            m_bDisposed = false;
            m_native = 0;
        }
    }
}
