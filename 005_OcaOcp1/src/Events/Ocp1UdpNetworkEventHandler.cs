/*
 * Releases the native side of the UDP event handler and then the base class, and picks the path by
 * whether disposal is explicit or comes from finalization.
 */
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using Oca.Occ.Proxies.Agents.Events;

namespace Oca.Ocp1.Events
{
  public partial class Ocp1UdpNetworkEventHandler : OcaNetworkEventHandler
  {

    private void Destructor()
    {
      // m_bDisposed makes repeated explicit disposal run the native teardown at most once.
      if (!this.@m_bDisposed)
        Ocp1UdpNetworkEventHandler_Destructor();
      this.@m_bDisposed = true;
    }

    [HandleProcessCorruptedStateExceptions]
    protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
    {
      if (disposing)
      {
        try
        {
          this.Destructor();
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
          Ocp1UdpNetworkEventHandler_Destructor();
        }
        finally
        {
          base.Dispose(false);
        }
      }
    }
  }
}
