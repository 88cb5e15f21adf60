/*
 * Exposes the SubdomainNameChanged event of a Dante media clock event handler and connects native
 * notifications to it. Native code calls InternalOnSubdomainNameChanged, which passes the raw
 * pointers to OnSubdomainNameChanged in the other part of the class. That method builds the event
 * data and calls raise_SubdomainNameChanged, which invokes the delegates held in
 * m_SubdomainNameChanged. Disposal releases the native part and then always disposes the base
 * handler.
 */
using Oca;
using Oca.Occ;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.Proxies.Agents.Events;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Ixdalin.Omneo.Events
{
    using OcaPropertyChangeType = Oca.Occ.DataTypes.EventSubscription.OcaPropertyChangeType;
    public partial class OmneoDanteMediaClockEventHandler : OcaMediaClockEventHandler
    {
        /// <summary>
        /// Add and remove are Synchronized, so they lock this instance. Two threads subscribing at
        /// once can't lose each other's delegate, because Combine and Remove each build a new list
        /// that is written back under that lock.
        /// </summary>
        public event EventHandler<OmneoSubdomainNameChangedEventArgs> SubdomainNameChanged
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.m_SubdomainNameChanged =
                    (EventHandler<OmneoSubdomainNameChangedEventArgs>)
                    Delegate.Combine(
                        (Delegate)(this.m_SubdomainNameChanged),
                        (Delegate)value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.m_SubdomainNameChanged =
                    (EventHandler<OmneoSubdomainNameChangedEventArgs>)
                    Delegate.Remove(
                        (Delegate)(this.m_SubdomainNameChanged),
                        (Delegate)value);
            }
        }
        /// <summary>
        /// The field is copied to a local before the null check, so a concurrent unsubscribe can't
        /// empty it between the check and the call. With no subscribers, the notification is
        /// dropped.
        /// </summary>
        [SpecialName]
        protected void raise_SubdomainNameChanged(
                        object sender,
                        OmneoSubdomainNameChangedEventArgs e)
        {
            EventHandler<OmneoSubdomainNameChangedEventArgs> handler = this.m_SubdomainNameChanged;
            if (null != handler)
                handler(sender, e);
        }
        /// <summary>
        /// Explicit disposal goes through DisposeInternal, which releases the native part at most
        /// once. Finalization calls NativeDispose directly. Either way, the finally block runs the
        /// base Dispose even if the release throws.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected override unsafe void Dispose(
            [MarshalAs(UnmanagedType.U1)] bool explicitInvocation)
        {
            if(explicitInvocation)
            {
                try
                {
                    DisposeInternal();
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
                    NativeDispose();
                }
                finally
                {
                    base.Dispose(explicitInvocation);
                }
            }
        }
        /// <summary>
        /// The flag is set after the check, so any later explicit Dispose skips NativeDispose.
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
        /// Forwards the native arguments unchanged to the conversion in the other part of the
        /// class.
        /// </summary>
        internal unsafe void InternalOnSubdomainNameChanged(
            UInt16 sessionID, OcaBlob* context, uint emitterONo, OcaString* subdomainName,
            OcaPropertyChangeType changeType)
        {
            OnSubdomainNameChanged(sessionID, context, emitterONo, subdomainName,
                changeType);
        }
    }
}
