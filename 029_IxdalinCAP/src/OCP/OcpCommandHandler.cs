/*
 * Wraps a native command handler and owns the worker thread that services it. The finalizer and
 * Dispose both route into Dispose(bool), and only the disposing path stops the thread. StartThread
 * sets the running flag before it starts a named thread on RunCommandHandler, passing this as its
 * argument. StopThread clears the flag and waits for that thread to end.
 */
using System;

using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Threading;

namespace Ixdalin.CAP.OCP
{
	public abstract partial class OcpCommandHandler: IDisposable
	{
		#region Dispose
		~OcpCommandHandler()
		{
			Dispose(false);
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

	  [HandleProcessCorruptedStateExceptions]
		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				StopThread();
			}
		}
		#endregion

		protected abstract unsafe global::OcpCommandHandler* NativeObject
		{
			get;
		}

		protected OcpCommandHandler()
		{
			m_runTimeout = 500;
			m_runThread = null;
			m_bRunning = false;
		}

		private void StartThread()
		{
			m_bRunning = true;
			Thread t = new Thread(RunCommandHandler);
			m_runThread = t;
			t.Name = "OcpCommandHandlerRunThread";
			m_runThread.Start(this);
		}

		private void StopThread()
		{
			if (m_bRunning)
			{
				Thread t = m_runThread;
				if (null != t)
				{
					m_bRunning = false;
					// Waits m_runTimeout times five, which is 500 × 5 = 2500 ms with the
					// constructor's default, before aborting the thread.
					if (!t.Join((int)m_runTimeout * 5))
					{
						m_runThread.Abort();
					}
					m_runThread = null;
				}
			}
		}

		private uint m_runTimeout;
		private Thread m_runThread;
		private bool m_bRunning;
	}
}
