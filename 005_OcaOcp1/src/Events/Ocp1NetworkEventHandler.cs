/*
 * Releases the native event handler object behind this wrapper during disposal. An explicit
 * dispose goes through OnDispose, which deletes the native handler only while m_bDisposed is false
 * and then sets it. The finalizer path deletes directly, and each path then hands the same flag to
 * the base class.
 */
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using Oca.Occ.DataTypes;
using Oca.Occ.Proxies;
using Oca.Occ.Proxies.Events;
using Oca.Occ.Proxies.Agents.Events;
using Oca.Occ.Proxies.Services;
using Oca.Occ.DataTypes.Network;

namespace Oca.Ocp1.Events
{
    /// <summary>
    /// <para>An Ocp1NetworkEventHandler instance is used by the host to forward notification of remote system
    /// events to application code.</para>
    /// </summary>
    public partial class Ocp1NetworkEventHandler : OcaNetworkEventHandler
    {
        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose(
            [MarshalAs(UnmanagedType.U1)]bool bDisposing)
        {
            if (bDisposing)
            {
                // The finally block makes the base class finish its disposal even when deleting
                // the native handler throws.
                try
                {
                    OnDispose();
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
                    ZDeleteOcp1NetworkEventHandler();
                }
                finally
                {
                    base.Dispose(false);
                }
            }
        }

        private void OnDispose()
        {
            if (!m_bDisposed)
            {
                ZDeleteOcp1NetworkEventHandler();
            }
            m_bDisposed = true;
        }
    }
}
