using System;
using System.Threading;

namespace Ixdalin.CAP.OCP
{
	public abstract partial class OcpCommandHandler
	{
		/// <summary>
		/// Prepares the handler for messages of up to messageBufferSize bytes and starts its run thread.
		/// </summary>
		public virtual bool Initialize(UInt32 messageBufferSize)
		{
			if (0 == messageBufferSize)
			{
				return false;
			}
			m_messageBufferSize = messageBufferSize;
			StartThread();
			return true;
		}

		/// <summary>
		/// Stops the run thread.
		/// </summary>
		public virtual void Shutdown()
		{
			StopThread();
		}

		public UInt32 MessageBufferSize
		{
			get { return m_messageBufferSize; }
		}

		/// <summary>
		/// Run thread: lets the native handler do its work every run timeout until StopThread clears m_bRunning.
		/// </summary>
		private void RunCommandHandler(object handler)
		{
			while (m_bRunning)
			{
				RunOnce(m_runTimeout);
			}
		}

		/// <summary>
		/// One pass of the native handler's work, waiting up to timeout milliseconds.
		/// </summary>
		protected virtual void RunOnce(UInt32 timeout)
		{
			Thread.Sleep((int)timeout);
		}

		private UInt32 m_messageBufferSize;
	}
}
