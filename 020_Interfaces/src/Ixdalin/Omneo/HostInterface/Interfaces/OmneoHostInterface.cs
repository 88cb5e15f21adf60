using System;
using System.Linq;
using System.Threading;
using System.Runtime.InteropServices;

using Ixdalin.Omneo.HostInterface;

namespace Ixdalin.Omneo.HostInterface.Interfaces
{
    /// <summary>
    /// Host interface singleton
    /// </summary>
    public sealed class OmneoHostInterface : IDisposable
    {
        #region IDisposable Members

        /// <summary>
        /// Finalizer
        /// </summary>
        ~OmneoHostInterface()
        {
            // The finalizer releases only the native host; it leaves the singleton field and the
            // polling thread alone.
            Dispose(false);
        }

        private bool m_bDisposed;

        /// <summary>
        /// The flag stops a repeated Dispose from stopping the thread or releasing the native host
        /// twice.
        /// </summary>
        private void DisposeCore()
        {
            if (!this.m_bDisposed)
            {
                // The polling thread is stopped before native release, so the loop cannot poll
                // after release.
                this.StopThread();
                // Clearing the singleton means the next Instance call builds a new host.
                m_singleton = null;
                // Native release runs after the thread has ended.
                Module1.Omneo_Host_Interface_Destroy();
            }
            this.m_bDisposed = true;
        }

        private void ReleaseNative()
        {
            Module1.Omneo_Host_Interface_Destroy();
        }

        /// <summary>
        /// Lets a corrupted-state exception from the native release be caught here.
        /// </summary>
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        protected void Dispose([MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                this.DisposeCore();
            }
            else
            {
                // Dispose of unmanaged resources.
                this.ReleaseNative();
            }
        }

        /// <summary>
        /// Releases all resources used by this object.
        /// </summary>
        public void Dispose()
        {
            // Dispose of managed and unmanaged resources.
            this.Dispose(true);

            // Tell the garbage collector not to call the finalizer
            // since all resources will be cleaned up by this Dispose method
            GC.SuppressFinalize(this);
        }

        #endregion

        private OmneoHostInterfaceFactory m_factory;

        /// <summary>
        /// The singleton instance
        /// </summary>
        private static OmneoHostInterface m_singleton = null;

        private static readonly object m_singletonLock = new object();

        private Thread m_runThread;

        private bool m_bRunning;

        /// <summary>
        /// Singleton accessor
        /// </summary>
        /// <returns>Singleton instance</returns>
        public static OmneoHostInterface Instance
        {
            // Creation is locked, so two threads calling at the same time share one instance.
            get
            {
                lock (m_singletonLock)
                {
                    if (null == m_singleton)
                    {
                        m_singleton = new OmneoHostInterface();
                    }
                    return m_singleton;
                }
            }
        }

        /// <summary>
        /// Default PSK identity
        /// </summary>
        unsafe public static string DefaultPskIdentity
        {
            get
            {
                return Module1.ConvertString(Module1.Omneo_Host_Interface_DefaultPskIdentity());
            }
        }

        /// <summary>
        /// Is Dante enabled when the unit is secure?
        /// </summary>
        public static bool DanteEnabledWhenSecure
        {
            // Marshalled as one byte to match the native bool.
            [return: MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
            get
            {
                return Module1.Omneo_Host_Interface_DanteEnabledWhenSecure();
            }
        }

        /// <summary>
        /// Number of connected controllers
        /// </summary>
        public static ushort NumberOfConnectedControllers
        {
            get
            {
                return Module1.Omneo_Host_Interface_get_NumberOfConnectedControllers();
            }
            set
            {
                Module1.Omneo_Host_Interface_set_NumberOfConnectedControllers(value);
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        OmneoHostInterface()
        {
            // Starts idle: no factory, no thread, nothing to release yet.
            this.m_bDisposed = false;
            this.m_factory = null;
            this.m_runThread = null;
            this.m_bRunning = false;
        }

        /// <summary>
        /// Initializes the host interface with the platform factory and starts the polling thread
        /// </summary>
        /// <param name="factory">Platform factory</param>
        unsafe public void Initialize(OmneoHostInterfaceFactory factory, int arg1, int arg2)
        {
            this.m_factory = factory;
            Module1.Omneo_Host_Interface_Initialize(factory.op_Implicit(), arg1, arg2);
            this.StartThread();
        }

        /// <summary>
        /// Stops the polling thread and terminates the native host
        /// </summary>
        unsafe public void Terminate()
        {
            this.StopThread();
            Module1.Omneo_Host_Interface_Terminate(Module1.Omneo_Host_Interface_GetInstance());
        }

        /// <summary>
        /// Retrieves the current OmneoServiceBrowser
        /// </summary>
        /// <returns>OmneoServiceBrowser instance</returns>
        unsafe public OmneoServiceBrowser RetrieveServiceBrowser()
        {
            OmneoServiceBrowser browser = null;
            // A null result from the native side gives a null browser, not an exception.
            IOcp1ServiceBrowser* nativeBrowser = Module1.RetrieveServiceBrowser(Module1.Omneo_Host_Interface_GetInstance());
            if (nativeBrowser != null)
            {
                // The new browser owns the native pointer and gives it back when disposed.
                browser = new OmneoServiceBrowser(nativeBrowser);
            }
            return browser;
        }

        /// <summary>
        /// Generates an AES key of the specified size using the local factory
        /// </summary>
        /// <param name="keySize">Size of the key</param>
        /// <returns>Generated AES key</returns>
        [return: MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        unsafe public bool GenerateAesKey(byte keySize, out byte[] key)
        {
            // Native buffer of keySize bytes; it is freed at the end on success and on failure.
            byte* buffer = (byte*)Module1.NewArray(keySize);
            // key stays null when generation fails.
            key = null;
            bool generated = Module1.GenerateAesKey(keySize, buffer);
            if (generated)
            {
                // A keySize of 0 gives an empty array when generation succeeds.
                key = new Byte[keySize];
                // A byte index is enough because keySize is a byte, at most 255.
                for (byte index = 0; index < keySize; index++)
                {
                    key[index] = buffer[index];
                }
            }
            // Free only after the bytes are copied into the managed array.
            Module1.DeleteArray(buffer);
            return generated;
        }

        /// <summary>
        /// Get the factory default PSK
        /// </summary>
        /// <returns>The factory default PSK</returns>
        unsafe public static byte[] GetFactoryDefaultPsk()
        {
            byte[] retVal;
            // The native length is read first and sizes the managed copy.
            ushort pskSize = Module1.Omneo_Host_Interface_DefaultPskKeySize();
            retVal = new Byte[pskSize];
            // Copies exactly that many bytes, so a length of 0 gives an empty array.
            Marshal.Copy((IntPtr)((void*)Module1.Omneo_Host_Interface_DefaultPskKey()), retVal, 0, (int)pskSize);
            return retVal;
        }

        /// <summary>
        /// Runs until m_bRunning is cleared, polling the native host about every 100 ms.
        /// </summary>
        private unsafe static void RunOmneoHostInterface(object obj)
        {
            OmneoHostInterface hostInterface = obj as OmneoHostInterface;
            // If stopped before the thread runs, it exits without polling.
            if (hostInterface.m_bRunning)
            {
                do
                {
                    Module1.RunOne(Module1.Omneo_Host_Interface_GetInstance());
                    // The pause limits CPU use and sets how quickly a stop request is seen.
                    Thread.Sleep(100);
                }
                while (hostInterface.m_bRunning);
            }
        }

        private void StartThread()
        {
            // The flag is set before Start so the loop sees it on its first check.
            this.m_bRunning = true;
            this.m_runThread = new Thread(new ParameterizedThreadStart(OmneoHostInterface.RunOmneoHostInterface));
            this.m_runThread.Name = "OmneoHostInterfaceRunThread";
            this.m_runThread.IsBackground = true;
            this.m_runThread.Start(this);
        }

        private void StopThread()
        {
            if (this.m_bRunning)
            {
                this.m_bRunning = false;
                // Waits up to 5000 ms before falling back to Abort.
                if (!this.m_runThread.Join(5000))
                {
                    this.m_runThread.Abort();
                }
                this.m_runThread = null;
            }
        }

        internal OmneoHostInterfaceFactory Factory
        {
            get
            {
                return this.m_factory;
            }
        }
    }
}
