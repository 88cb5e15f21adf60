using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;

using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.Proxies.Framework;
using Oca.Occ.Proxies.Framework.Events;
using Oca.Occ.Proxies.Managers.Events;
using System.Security.Permissions;

namespace Ixdalin.Omneo.Events
{
    public partial class OmneoFirmwareManagerEventHandler : Oca.Occ.Proxies.Managers.Events.OcaFirmwareManagerEventHandler
    {
        /// <summary>
        /// Native release happens once; repeated calls only set the flag.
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
  // The managed path is guarded by the disposed flag; the finalizer path calls NativeDispose
  // directly.
  if (disposing)
  {
    try
    {
      DisposeInternal();
 // We don't need to do any managed object deallocation here.
    }
    finally
    {
      // The base class is disposed whether or not native release succeeds.
      base.Dispose(disposing);
    }
  }
  else
  try
  {
    // Finalizer path: only native memory is released.
    NativeDispose();
  }
  finally
  {
    base.Dispose(disposing);
  }
}

    }
}
