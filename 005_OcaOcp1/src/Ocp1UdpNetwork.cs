/*
 * Wraps a native UDP network object: each socket and session member casts the handle from Native
 * to the native type, calls one NativeMethods function and converts the result to an OCA type.
 * Port queries, opening and closing the notification socket, multicast group membership and
 * session ID checks all follow that pattern. Disposal releases the native object in one of two
 * ways: once through Destructor, or during finalization followed by the OcaNetwork finalizer.
 */
using System;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using Oca.Occ.ControlClasses.Agents;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;


namespace Oca.Ocp1
{

  public partial class Ocp1UdpNetwork : OcaNetwork, IDisposable
  {

    public OcaUint16 UdpNotificationSocketPort
    {
      get
      {
        unsafe
        {
          OcaUint16 val = (OcaUint16)NativeMethods.GetUdpNotificationSocketPort(((global::Ocp1UdpNetwork*)this.@Native));
          // Keeps this reachable until the native call returns, so finalization cannot release the
          // native object while the call is still using it.
          GC.KeepAlive((object)this);
          return val;
        }
      }
    }

    public OcaUint16 InsecureListenSocketPort
    {
      get
      {
        unsafe
        {
          OcaUint16 val = (OcaUint16)NativeMethods.GetInsecureListenSocketPort(((global::Ocp1UdpNetwork*)this.@Native));
          GC.KeepAlive((object)this);
          return val;
        }
      }
    }

    /// <summary>
    /// Starts undisposed with m_native set to zero, and this constructor creates no native object.
    /// </summary>
    protected unsafe Ocp1UdpNetwork()
    {
      this.@m_bDisposed = false;
      this.@m_native = 0L;
    }

    private void Destructor()
    {
      if (!this.@m_bDisposed)
        Ocp1UdpNetwork_Destructor();
      this.@m_bDisposed = true;
    }

    public OcaBoolean OpenUdpNotificationSocket(OcaUint16 port)
    {
      unsafe
      {
        OcaBoolean val = (OcaBoolean)NativeMethods.OpenUdpNotificationSocket(((global::Ocp1UdpNetwork*)this.@Native), (ushort)port);
        GC.KeepAlive((object)this);
        return val;
      }
    }

    public OcaBoolean CloseUdpNotificationSocket()
    {
      unsafe
      {
        OcaBoolean val = (OcaBoolean)NativeMethods.CloseUdpNotificationSocket(((global::Ocp1UdpNetwork*)this.@Native));
        GC.KeepAlive((object)this);
        return val;
      }
    }

    public OcaBoolean JoinUdpNotificationMulticastGroup(Ocp1NetworkAddress address)
    {
      // A null address is rejected here, before it can reach the native call.
      if (null == (object)address)
        throw new ArgumentNullException(nameof(address));
      unsafe
      {
        OcaBoolean val = (OcaBoolean)NativeMethods.JoinUdpNotificationMulticastGroup(((global::Ocp1UdpNetwork*)this.@Native), address);
        // The address is kept alive as well, since the native call receives it.
        GC.KeepAlive((object)address);
        GC.KeepAlive((object)this);
        return val;
      }
    }

    public OcaBoolean LeaveUdpNotificationMulticastGroup(Ocp1NetworkAddress address)
    {
      if (null == (object)address)
        throw new ArgumentNullException(nameof(address));
      unsafe
      {
        OcaBoolean val = (OcaBoolean)NativeMethods.LeaveUdpNotificationMulticastGroup(((global::Ocp1UdpNetwork*)this.@Native), address);
        GC.KeepAlive((object)address);
        GC.KeepAlive((object)this);
        return val;
      }
    }

    public OcaBoolean IsSessionIDValid(OcaSessionID sessionID)
    {
      unsafe
      {
        // The result is held until GC.KeepAlive on this, like the other native calls here.
        OcaBoolean val = (OcaBoolean)NativeMethods.IsSessionIDValid(((global::Ocp1UdpNetwork*)this.@Native), (ushort)sessionID);
        GC.KeepAlive((object)this);
        return val;
      }
    }

    [HandleProcessCorruptedStateExceptions]
    protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
    {
      if (disposing)
      {
        // Explicit disposal goes through Destructor, so a repeated Dispose call skips the native
        // teardown.
        this.Destructor();
      }
      else
      {
        try
        {
          Ocp1UdpNetwork_Destructor();
        }
        finally
        {
          // Runs the OcaNetwork finalizer through reflection after the native teardown, even if
          // that teardown throws.
          typeof(OcaNetwork).GetMethod("Finalize", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(this, null);
        }
      }
    }

    /// <summary>
    /// Callers dispose through Dispose(true), and suppressing finalization afterwards stops the
    /// finalizer path from running the teardown a second time.
    /// </summary>
    public sealed override void Dispose()
    {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }
  }
}
