/*
 * Keeps a process-wide stack of EventHandler callbacks and calls them when the current AppDomain
 * unloads or the process exits. The static constructor creates the lock and then the single
 * instance. Callers register through AddHandler on that instance, and registration and invocation
 * share one lock.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Security;

namespace CrtImplementationDetails
{
    internal class ModuleUninitializer : Stack
    {
        internal static ModuleUninitializer _ModuleUninitializer;

        private static object @lock;

        [SecuritySafeCritical]
        internal void AddHandler(EventHandler handler)
        {
            lock (@lock)
            {
                RuntimeHelpers.PrepareDelegate(handler);
                // Stack enumeration starts at the top, so later handlers run first: if A and then
                // B are pushed, SingletonDomainUnload calls B and then A.
                Push(handler);
            }
        }

        [SecurityCritical]
        static ModuleUninitializer()
        {
            @lock = new object();
            _ModuleUninitializer = new ModuleUninitializer();
        }

        [SecuritySafeCritical]
        private ModuleUninitializer()
        {
            EventHandler eventHandler = new EventHandler(SingletonDomainUnload);
            AppDomain.CurrentDomain.DomainUnload += eventHandler;
            AppDomain.CurrentDomain.ProcessExit += eventHandler;
        }

        [PrePrepareMethod]
        [SecurityCritical]
        private void SingletonDomainUnload(object source, EventArgs arguments)
        {
            lock (@lock)
            {
                foreach (EventHandler item in this)
                {
                    item(source, arguments);
                }
            }
        }
    }
}
