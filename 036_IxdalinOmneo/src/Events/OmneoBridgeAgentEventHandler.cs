using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;

using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.ControlClasses.Framework;
using Oca.Occ.ControlClasses.Agents;
using Oca.Occ.Proxies.Framework;
using Oca.Occ.Proxies.Framework.Events;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.ControlClasses.Network;
using Oca.Occ.Proxies.Agents.Events;
using System.Security.Permissions;

namespace Ixdalin.Omneo.Events
{
    public partial class OmneoBridgeAgentEventHandler : Oca.Occ.Proxies.Agents.Events.OcaAgentEventHandler
    {
        /// <summary>
        /// Native resources are released only on the first call.
        /// </summary>
        private void DisposeInternal()
        {
          if(!m_bDisposed)
          {
            NativeDispose();
          }

          m_bDisposed = true;
        }

 /// <summary>
/// Releases the unmanaged resources used by the object.
/// </summary>
/// <param name="disposing">
/// If true, it is safe to release managed resources also.
/// </param>
        [HandleProcessCorruptedStateExceptions]
protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
{
  // The managed path checks the disposed flag; the finalizer path below calls NativeDispose
  // without it.
  if (disposing)
  {
    try
    {
      DisposeInternal();
 // We don't need to do any managed object deallocation here.
    }
    finally
    {
      // The base class is disposed even when native release fails.
      base.Dispose(disposing);
    }
  }
  else
  try
  {
    // Finalizer path: only native state is touched.
    NativeDispose();
  }
  finally
  {
    base.Dispose(disposing);
  }
}

    }
}
