using System;
using System.Collections.Generic;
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
    using OmneoArniDeviceType = Ixdalin.Omneo.DataTypes.OmneoArniDeviceType;
    using OmneoArniPortState = Ixdalin.Omneo.DataTypes.OmneoArniPortState;
    public partial class OmneoArniAgentEventHandler : Oca.Occ.Proxies.Agents.Events.OcaAgentEventHandler
    {
        /// <summary>
        /// Native resources are released at most once; later calls only keep the flag set.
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
  // The managed path goes through the disposed flag, while the finalizer path calls NativeDispose
  // directly without checking it.
  if (disposing)
  {
    try
    {
      DisposeInternal();
 // We don't need to do any managed object deallocation here.
    }
    finally
    {
      // The base class is disposed even if native release throws, so its own cleanup is never
      // skipped.
      base.Dispose(disposing);
    }
  }
  else
  try
  {
    // Finalizer path: only native memory is released here, because other managed objects may
    // already have been finalized.
    NativeDispose();
  }
  finally
  {
    base.Dispose(disposing);
  }
}

        /// <summary>
        /// Backing delegate for MemoryUtilization; null while there are no subscribers.
        /// </summary>
        private EventHandler<OmneoMemoryUtilizationEventArgs> m_memoryUtilizationHandler;

        public event EventHandler<OmneoMemoryUtilizationEventArgs> MemoryUtilization
        {
            // Synchronized locks on the instance, so concurrent add and remove calls cannot lose a
            // subscriber while the delegate is rebuilt.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                // Delegate.Combine returns a new delegate rather than changing the stored one, so
                // a copy held by a raiser keeps its old list.
                m_memoryUtilizationHandler = (EventHandler<OmneoMemoryUtilizationEventArgs>)Delegate.Combine(m_memoryUtilizationHandler, value);
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                m_memoryUtilizationHandler = (EventHandler<OmneoMemoryUtilizationEventArgs>)Delegate.Remove(m_memoryUtilizationHandler, value);
            }
        }

 /// <summary>
/// Raises event MemoryUtilization
/// </summary>
/// <param name="sender">event sender object</param>
/// <param name="e">event arguments</param>
[System.Runtime.CompilerServices.SpecialName]
protected void raise_MemoryUtilization(object sender, OmneoMemoryUtilizationEventArgs e)
{
  // The field is copied to a local first, so an unsubscribe on another thread between the check
  // and the call cannot cause a null invocation.
  EventHandler<OmneoMemoryUtilizationEventArgs> evt = m_memoryUtilizationHandler;
  if (null != evt) evt(sender, e);
}

        /// <summary>
        /// Backing delegate for DnsUtilization; stays null until the first handler is added.
        /// </summary>
        private EventHandler<OmneoDnsUtilizationEventArgs> m_dnsUtilizationHandler;

        public event EventHandler<OmneoDnsUtilizationEventArgs> DnsUtilization
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                m_dnsUtilizationHandler = (EventHandler<OmneoDnsUtilizationEventArgs>)Delegate.Combine(m_dnsUtilizationHandler, value);
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                m_dnsUtilizationHandler = (EventHandler<OmneoDnsUtilizationEventArgs>)Delegate.Remove(m_dnsUtilizationHandler, value);
            }
        }

 /// <summary>
/// Raises event DnsUtilization
/// </summary>
/// <param name="sender">event sender object</param>
/// <param name="e">event arguments</param>
[System.Runtime.CompilerServices.SpecialName]
protected void raise_DnsUtilization(object sender, OmneoDnsUtilizationEventArgs e)
{
  // A local snapshot is taken, so the null check and the call see the same delegate.
  EventHandler<OmneoDnsUtilizationEventArgs> evt = m_dnsUtilizationHandler;
  if (null != evt) evt(sender, e);
}

        /// <summary>
        /// Backing delegate for NodeNameInformationChanged.
        /// </summary>
        private EventHandler<OmneoNodeNameInformationChangedEventArgs> m_nodeNameInformationChangedHandler;

        public event EventHandler<OmneoNodeNameInformationChangedEventArgs> NodeNameInformationChanged
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                m_nodeNameInformationChangedHandler = (EventHandler<OmneoNodeNameInformationChangedEventArgs>)Delegate.Combine(m_nodeNameInformationChangedHandler, value);
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                m_nodeNameInformationChangedHandler = (EventHandler<OmneoNodeNameInformationChangedEventArgs>)Delegate.Remove(m_nodeNameInformationChangedHandler, value);
            }
        }

 /// <summary>
/// Raises event NodeNameInformationChanged
/// </summary>
/// <param name="sender">event sender object</param>
/// <param name="e">event arguments</param>
[System.Runtime.CompilerServices.SpecialName]
protected void raise_NodeNameInformationChanged(object sender, OmneoNodeNameInformationChangedEventArgs e)
{
  // Handlers run on the calling thread; an exception from one handler stops the rest of the list.
  EventHandler<OmneoNodeNameInformationChangedEventArgs> evt = m_nodeNameInformationChangedHandler;
  if (null != evt) evt(sender, e);
}

        /// <summary>
        /// Backing delegate for DomainNameInformationChanged.
        /// </summary>
        private EventHandler<OmneoDomainNameInformationChangedEventArgs> m_domainNameInformationChangedHandler;

        public event EventHandler<OmneoDomainNameInformationChangedEventArgs> DomainNameInformationChanged
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                m_domainNameInformationChangedHandler = (EventHandler<OmneoDomainNameInformationChangedEventArgs>)Delegate.Combine(m_domainNameInformationChangedHandler, value);
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                m_domainNameInformationChangedHandler = (EventHandler<OmneoDomainNameInformationChangedEventArgs>)Delegate.Remove(m_domainNameInformationChangedHandler, value);
            }
        }

 /// <summary>
/// Raises event DomainNameInformationChanged
/// </summary>
/// <param name="sender">event sender object</param>
/// <param name="e">event arguments</param>
[System.Runtime.CompilerServices.SpecialName]
protected void raise_DomainNameInformationChanged(object sender, OmneoDomainNameInformationChangedEventArgs e)
{
  // The snapshot guards against the handler being removed during the raise.
  EventHandler<OmneoDomainNameInformationChangedEventArgs> evt = m_domainNameInformationChangedHandler;
  if (null != evt) evt(sender, e);
}

        /// <summary>
        /// Backing delegate for PtpInformationChanged.
        /// </summary>
        private EventHandler<OmneoPtpInformationChangedEventArgs> m_ptpInformationChangedHandler;

        public event EventHandler<OmneoPtpInformationChangedEventArgs> PtpInformationChanged
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                m_ptpInformationChangedHandler = (EventHandler<OmneoPtpInformationChangedEventArgs>)Delegate.Combine(m_ptpInformationChangedHandler, value);
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                m_ptpInformationChangedHandler = (EventHandler<OmneoPtpInformationChangedEventArgs>)Delegate.Remove(m_ptpInformationChangedHandler, value);
            }
        }

 /// <summary>
/// Raises event PtpInformationChanged
/// </summary>
/// <param name="sender">event sender object</param>
/// <param name="e">event arguments</param>
[System.Runtime.CompilerServices.SpecialName]
protected void raise_PtpInformationChanged(object sender, OmneoPtpInformationChangedEventArgs e)
{
  // Raising with no subscribers does nothing.
  EventHandler<OmneoPtpInformationChangedEventArgs> evt = m_ptpInformationChangedHandler;
  if (null != evt) evt(sender, e);
}


        /// <summary>
        /// Backing delegate for DnsInformationChanged.
        /// </summary>
        private EventHandler<OmneoDnsInformationChangedEventArgs> m_dnsInformationChangedHandler;

        public event EventHandler<OmneoDnsInformationChangedEventArgs> DnsInformationChanged
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                m_dnsInformationChangedHandler = (EventHandler<OmneoDnsInformationChangedEventArgs>)Delegate.Combine(m_dnsInformationChangedHandler, value);
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                m_dnsInformationChangedHandler = (EventHandler<OmneoDnsInformationChangedEventArgs>)Delegate.Remove(m_dnsInformationChangedHandler, value);
            }
        }

 /// <summary>
/// Raises event DnsInformationChanged
/// </summary>
/// <param name="sender">event sender object</param>
/// <param name="e">event arguments</param>
[System.Runtime.CompilerServices.SpecialName]
protected void raise_DnsInformationChanged(object sender, OmneoDnsInformationChangedEventArgs e)
{
  // The snapshot keeps the null check and the invocation consistent across threads.
  EventHandler<OmneoDnsInformationChangedEventArgs> evt = m_dnsInformationChangedHandler;
  if (null != evt) evt(sender, e);
}

        /// <summary>
        /// Called by generated native code for event MemoryUtilization
        /// </summary>
        /// <param name="sessionID">indicates whether returned event is sent directly (0) or from notification we are subscribed to</param>
        /// <param name="context">event context</param>
        /// <param name="emitterONo">event emitter object number</param>
        /// <param name="memoryUtilization">emitted event argument</param>
        internal unsafe void InternalOnMemoryUtilization(UInt16 sessionID, OcaBlob* context, UInt32 emitterONo, byte memoryUtilization)
        {
          // The raw native pointers are passed on as they are; they are valid only during this
          // callback, so nothing may keep them afterwards.
          OnMemoryUtilization(sessionID, context, emitterONo, memoryUtilization);
        }

        /// <summary>
        /// Called by generated native code for event DnsUtilization
        /// </summary>
        /// <param name="sessionID">indicates whether returned event is sent directly (0) or from notification we are subscribed to</param>
        /// <param name="context">event context</param>
        /// <param name="emitterONo">event emitter object number</param>
        /// <param name="dnsUtilization">emitted event argument</param>
        internal unsafe void InternalOnDnsUtilization(UInt16 sessionID, OcaBlob* context, UInt32 emitterONo, UInt32 dnsUtilization)
        {
          // Entry point from native code; the argument is forwarded unchanged.
          OnDnsUtilization(sessionID, context, emitterONo, dnsUtilization);
        }

        /// <summary>
        /// Called by generated native code for event NodeNameInformationChanged
        /// </summary>
        /// <param name="sessionID">indicates whether returned event is sent directly (0) or from notification we are subscribed to</param>
        /// <param name="context">event context</param>
        /// <param name="emitterONo">event emitter object number</param>
        /// <param name="nodeName">emitted event argument</param>
        /// <param name="dnsServer">emitted event argument</param>
        /// <param name="dnsZone">emitted event argument</param>
        /// <param name="ipAddress">emitted event argument</param>
        internal unsafe void InternalOnNodeNameInformationChanged(UInt16 sessionID, OcaBlob* context, UInt32 emitterONo, OcaString* nodeName, OcaString* dnsServer, OcaString* dnsZone, OcaString* ipAddress)
        {
          // The four string pointers are owned by the native caller and must be converted before
          // this call returns.
          OnNodeNameInformationChanged(sessionID, context, emitterONo, nodeName, dnsServer, dnsZone, ipAddress);
        }

        /// <summary>
        /// Called by generated native code for event DomainNameInformationChanged
        /// </summary>
        /// <param name="sessionID">indicates whether returned event is sent directly (0) or from notification we are subscribed to</param>
        /// <param name="context">event context</param>
        /// <param name="emitterONo">event emitter object number</param>
        /// <param name="deviceType">emitted event argument</param>
        /// <param name="nodeName">emitted event argument</param>
        /// <param name="subDomainName">emitted event argument</param>
        /// <param name="dnsServer">emitted event argument</param>
        /// <param name="ipAddress">emitted event argument</param>
        /// <param name="subnetMask">emitted event argument</param>
        internal unsafe void InternalOnDomainNameInformationChanged(UInt16 sessionID, OcaBlob* context, UInt32 emitterONo, OmneoArniDeviceType deviceType, OcaString* nodeName, OcaString* subDomainName, OcaString* dnsServer, OcaString* ipAddress, OcaString* subnetMask)
        {
          // The device type and string pointers are passed on as they are; the native side keeps
          // ownership of the strings.
          OnDomainNameInformationChanged(sessionID, context, emitterONo, deviceType, nodeName, subDomainName, dnsServer, ipAddress, subnetMask);
        }

        /// <summary>
        /// Called by generated native code for event PtpInformationChanged
        /// </summary>
        /// <param name="sessionID">indicates whether returned event is sent directly (0) or from notification we are subscribed to</param>
        /// <param name="context">event context</param>
        /// <param name="emitterONo">event emitter object number</param>
        /// <param name="numberOfUnicastDevices">emitted event argument</param>
        /// <param name="unicastPortState">emitted event argument</param>
        /// <param name="multicastPortState">emitted event argument</param>
        internal unsafe void InternalOnPtpInformationChanged(UInt16 sessionID, OcaBlob* context, UInt32 emitterONo, byte numberOfUnicastDevices, OmneoArniPortState unicastPortState, OmneoArniPortState multicastPortState)
        {
          // A byte count means the reported number of unicast devices is limited to 0 through 255.
          OnPtpInformationChanged(sessionID, context, emitterONo, numberOfUnicastDevices, unicastPortState, multicastPortState);
        }

        /// <summary>
        /// Called by generated native code for event DnsInformationChanged
        /// </summary>
        /// <param name="sessionID">indicates whether returned event is sent directly (0) or from notification we are subscribed to</param>
        /// <param name="context">event context</param>
        /// <param name="emitterONo">event emitter object number</param>
        /// <param name="enabled">emitted event argument</param>
        /// <param name="namedRunning">emitted event argument</param>
        /// <param name="dnsextdRunning">emitted event argument</param>
        internal unsafe void InternalOnDnsInformationChanged(UInt16 sessionID, OcaBlob* context, UInt32 emitterONo, [MarshalAs(UnmanagedType.U1)] bool enabled, [MarshalAs(UnmanagedType.U1)] bool namedRunning, [MarshalAs(UnmanagedType.U1)] bool dnsextdRunning)
        {
          // The bools are marshalled as single bytes to match the native signature.
          OnDnsInformationChanged(sessionID, context, emitterONo, enabled, namedRunning, dnsextdRunning);
        }

    }
}
