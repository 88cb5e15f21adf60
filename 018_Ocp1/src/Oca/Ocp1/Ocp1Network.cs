/*
 * Wraps a native OCP.1 network object and exposes its three socket ports, UDP notification socket
 * control, multicast group membership and session ID checks as managed calls. Each member casts
 * `Native` to the native pointer type, forwards the call to a generated access function and
 * converts the raw result to an OCA data type. After every call `GC.KeepAlive` holds the wrapper,
 * and any wrapped argument, reachable until the native call returns. The native object is released
 * once through `Dispose()`, or by the finalizer if `Dispose()` was never called; the event handler
 * class follows the same release pattern and then disposes its base.
 */
using Ocp1Library;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.DataTypes.Framework;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using System;
using Oca.Occ.ControlClasses.Agents;
using Oca.Occ.DataTypes.Addressing;

namespace Oca.Ocp1
{
    public partial class Ocp1Network : OcaNetwork, IDisposable
    {

        /// <summary>
        /// Read from the native object on every access; nothing is cached on the managed side, so a
        /// reopened socket is seen at once.
        /// </summary>
        public Oca.Occ.DataTypes.OcaUint16 UdpNotificationSocketPort
        {
                    get
        {
                            unsafe
                            {
                                OcaUint16 __native_result__;
                                    __native_result__ = (OcaUint16)Ocp1NetworkAccess.Get_UdpNotificationSocketPort(
                                        (global::Ocp1Network*)Native);
                                    // Without this the wrapper could become unreachable during the
                                    // native read, and its finalizer could free the native object
                                    // while the call is still using it.
                                    System.GC.KeepAlive(this);

                                                                return __native_result__;
                            }
                    }

        }


        public Oca.Occ.DataTypes.OcaUint16 SecureListenSocketPort
        {
                    get
        {
                            unsafe
                            {
                                OcaUint16 __native_result__;
                                    __native_result__ = (OcaUint16)Ocp1NetworkAccess.Get_SecureListenSocketPort(
                                        (global::Ocp1Network*)Native);
                                    System.GC.KeepAlive(this);

                                                                return __native_result__;
                            }
                    }

        }


        public Oca.Occ.DataTypes.OcaUint16 InsecureListenSocketPort
        {
                    get
        {
                            unsafe
                            {
                                OcaUint16 __native_result__;
                                    __native_result__ = (OcaUint16)Ocp1NetworkAccess.Get_InsecureListenSocketPort(
                                        (global::Ocp1Network*)Native);
                                    System.GC.KeepAlive(this);

                                                                return __native_result__;
                            }
                    }

        }


        /// <summary>
        /// Allocates nothing: the native pointer starts as null and the disposed flag as false.
        /// </summary>
        protected Ocp1Network()
            
        {
                        unsafe
                        {
            m_bDisposed = false;
            m_native = (global::Ocp1Network*)0;
                    }
        }

        ~Ocp1Network()
        {
            Dispose(false);
        }


        /// <summary>
        /// The flag makes a repeat `Dispose()` a no-op, so the native object is released at most
        /// once along this path.
        /// </summary>
        void __Dispose()
        {
            if (m_bDisposed == false)
            {
                OcaOn1NetworkRelease_Wrapper();
            }
            m_bDisposed = true;
        }

        /// <summary>
        /// The port is narrowed to `ushort` for the native call; the returned boolean is the native
        /// result of opening the socket.
        /// </summary>
        public Oca.Occ.DataTypes.OcaBoolean OpenUdpNotificationSocket(
            Oca.Occ.DataTypes.OcaUint16 port)
        {
            unsafe
            {
                OcaBoolean __native_result__;
                    __native_result__ = (OcaBoolean)OcaOcp1Network_OpenUdpNotificationSocketAccess.Call(
                        (global::Ocp1Network*)Native,
                        (ushort)port
                        );
                System.GC.KeepAlive(this);

                return __native_result__;
            }
        }

        /// <summary>
        /// Takes no arguments; the returned boolean is the native result of closing the socket.
        /// </summary>
        public Oca.Occ.DataTypes.OcaBoolean CloseUdpNotificationSocket()
        {
            unsafe
            {
                OcaBoolean __native_result__;
                    __native_result__ = (OcaBoolean)OcaOcp1Network_CloseUdpNotificationSocketAccess.Call(
                        (global::Ocp1Network*)Native
                        );
                System.GC.KeepAlive(this);

                return __native_result__;
            }
        }

        public Oca.Occ.DataTypes.OcaBoolean JoinUdpNotificationMulticastGroup(Ocp1NetworkAddress address)
        {
            unsafe 
            {
                // Checked before `address.op_Implicit()`, which would otherwise throw a
                // `NullReferenceException` instead of naming the parameter.
                if (null == (object)address)
                {
                    throw new ArgumentNullException("address");
                }
                OcaBoolean __native_result__;
                    __native_result__ = (OcaBoolean)OcaOcp1Network_JoinUdpNotificationMulticastGroupAccess.Call(
                        (global::Ocp1Network*)Native,
                        address.op_Implicit()
                        );
                // The native call received only the address's raw pointer, so the managed address
                // must stay alive until that call has returned.
                System.GC.KeepAlive(address);
                System.GC.KeepAlive(this);

                return __native_result__;
            }
        }

        public Oca.Occ.DataTypes.OcaBoolean LeaveUdpNotificationMulticastGroup(Ocp1NetworkAddress address)
        {
            unsafe 
            {
                // Same null guard as in the join call, for the same reason.
                if (null == (object)address)
                {
                    throw new ArgumentNullException("address");
                }
                OcaBoolean __native_result__;
                    __native_result__ = (OcaBoolean)OcaOcp1Network_LeaveUdpNotificationMulticastGroupAccess.Call(
                        (global::Ocp1Network*)Native,
                        address.op_Implicit()
                        );
                System.GC.KeepAlive(address);
                System.GC.KeepAlive(this);

                return __native_result__;
            }
        }

        /// <summary>
        /// The session ID is narrowed to `ushort` before being handed to the native validity check.
        /// </summary>
        public Oca.Occ.DataTypes.OcaBoolean IsSessionIDValid(
            Oca.Occ.DataTypes.Framework.OcaSessionID sessionID)
        {
            unsafe
            {
                OcaBoolean __native_result__;
                    __native_result__ = (OcaBoolean)OcaOcp1Network_IsSessionIDValidAccess.Call(
                        (global::Ocp1Network*)Native,
                        (ushort)sessionID
                        );
                System.GC.KeepAlive(this);

                return __native_result__;
            }
        }


        #region IDisposable Members

        /// <summary>
        /// The `true` path goes through `__Dispose` and its flag; the `false` path, reached from
        /// the finalizer, calls the release wrapper directly.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose(
            [MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                __Dispose();
            }
            else
            {
                // When is Dispose(false) ever called?  At finalization...
                // and the Finalizer doesn't run while managed callbacks are taking place
                // nor does Finalize() ever run in the middle of a managed-to-native transition.
                // So, we know that at such a time, releasing unmanaged memory is safe here.
                // It is not safe, however, to dispose of any managed/embedded objects.
                OcaOn1NetworkRelease_Wrapper();
            }
        }
        
        /// <summary>
        /// Disposes of resources used by this object.
        /// </summary>
        public sealed override void Dispose()
        {
            // Runs the guarded release first, so the finalizer can be suppressed once it is no
            // longer needed.
            Dispose(true);
            // Stops the finalizer from running `Dispose(false)` later and releasing the same
            // native object a second time.
            GC.SuppressFinalize(this);
        }

        #endregion 
        
    }
}

namespace Oca.Ocp1.Events
{
    public partial class Ocp1NetworkEventHandler : Oca.Occ.Proxies.Agents.Events.OcaNetworkEventHandler
    {

        /// <summary>
        /// Same once-only guard as the network class, applied to the event handler's native object.
        /// </summary>
        void __Dispose()
        {

            if (m_bDisposed == false)
            {
                OcaOcp1NetworkEventHandlerRelease_Wrapper();
            }

            m_bDisposed = true;
        }

        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                // The `finally` block makes `base.Dispose(true)` run even if the native release
                // throws.
                try
                {
                    __Dispose();
                }
                finally
                {
                    base.Dispose(true);
                }
            }
            else
            {
                // When is Dispose(false) ever called?  At finalization...
                // and the Finalizer doesn't run while managed callbacks are taking place
                // nor does Finalize() ever run in the middle of a managed-to-native transition.
                // So, we know that at such a time, releasing unmanaged memory is safe here.
                // It is not safe, however, to dispose of any managed/embedded objects.
                try
                {
                    // On the finalizer path the release runs first, and the base class is then
                    // disposed with `false` in the `finally` block below.
                    OcaOcp1NetworkEventHandlerRelease_Wrapper();
                }
                finally
                {
                    base.Dispose(false);
                }
            }
        }
    }
}
