using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;

namespace Ixdalin.Omneo.Helpers
{
	/// <summary>
	/// Runs queued methods each on a new thread, with a semaphore capping how many run at once.
	/// </summary>
	public class ManagedThreadPool : BaseClass
	{
		/// <summary>
		/// The time that can be waiting for the thread to join
		/// </summary>
		private const int THREADJOINTIMEOUT = 500;

		public delegate void MethodToInvoke(object[] args);

		// Keep all worker threads in one place so we have access to them...and know
		// how many there are...
		private List<Thread> m_workerThreads;

		// Form a message in the waiting q to prevent sequential access issues
		// globally.
		private class MethodMessage
		{
			private MethodToInvoke m_method;
			private object[] m_args;
			private Thread m_runningThread;

			public MethodToInvoke Method
			{
				get { return m_method; }
			}

			public object[] Arguments
			{
				get { return m_args; }
			}

			public Thread RunningThread
			{
				get
				{
					return m_runningThread;
				}
				set
				{
					m_runningThread = value;
				}
			}

            public MethodMessage(MethodToInvoke method, object[] args)
            {
                m_method = method;
                m_args = args;
            }
        }

		/// <summary>
		/// The time to wait for a thread to join before forcing an abandoment.
		/// This prevents prolonged application hang if for some reason there is a
		/// deadlock or the thread has died. Typically this can be safely set to 
		/// zero as well so that we have a brutal termination of the threads..
		/// </summary>
		private int m_joinTimeout = THREADJOINTIMEOUT;

		// Messages get queued here...

		private BlockingQueue<MethodMessage> m_waitingQ = new BlockingQueue<MethodMessage>();

		private bool m_bClosed;

		// Lock for manipualting the balancing list...
		private object m_locker = new object();

		// Flag the user has requested us to stop processing messages and close
		private bool m_bPreparingForClose;

		// The thread we are execoting methods on at any time
		private System.Threading.Semaphore m_methodsSemaphore;

		// The thread that awaits method actions. Awaiting on the Command Queue
		private Thread m_runThread;

        /// <summary>
        /// Dispose the base thread pool class
        /// </summary>
        /// <param name="disposing">If true disposing of unmanaged resources</param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (this.Disposed == false)
                {
                    // If disposing equals true, dispose all managed
                    // and unmanaged resources.
                    if (disposing)
                    {
                        // Dispose managed resources.
                        Terminate();
                        if (m_methodsSemaphore != null)
                        {
                            m_methodsSemaphore.Close();
                        }
                    }
                }
            }
            finally
            {
                // Call base class implementation.
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Constructs a managed thread pool with a given maximum number of threads.
        /// </summary>
        /// <param name="maxThreads">The maximum number of threads the thread pool will use.</param>
        public ManagedThreadPool(int maxThreads)
        {
        	m_workerThreads = new List<Thread>();

        	// Initial and maximum count are equal, so all maxThreads slots are free at start.
        	m_methodsSemaphore = new Semaphore(maxThreads, maxThreads);

            // Create our thread to run...(but is not yet started)
            m_runThread = new Thread(new ThreadStart(RunMethods));
            m_runThread.Name = string.Format(CultureInfo.InvariantCulture, "ManagedThreadPool, count {0}", maxThreads);

            // Start the thread. Its up to the callers to queue methods to be run on that thread.
            m_runThread.Start();
        }

        /// <summary>
        /// Constructs a managed thread pool with a given maximum number of threads and a given join time.
        /// </summary>
        /// <remarks>
        /// The join time is the amount of time that the system will wait for threads in the pool to exit
        /// when closing the pool. If a thread does not exit in this amount of time it will forceably be
        /// terminated by the system. A value of 0 will always forceably terminate the threads after they
        /// finish the current function being executed. 
        /// </remarks>
        /// <param name="maxThreads">The maximum number of threads the thread pool will use.</param>
        /// <param name="joinTimeout">The number of milliseconds to use when waiting for the pool threads to end.</param>
        public ManagedThreadPool(int maxThreads, int joinTimeout)
        {
        	m_workerThreads = new List<Thread>();
        	
        	m_methodsSemaphore = new Semaphore(maxThreads, maxThreads);

            m_joinTimeout = joinTimeout;

            // Create our thread to run...(but is not yet started)
            m_runThread = new Thread(new ThreadStart(RunMethods));
            m_runThread.Name = string.Format(CultureInfo.InvariantCulture, "ManagedThreadPool, count {0}", maxThreads);

            // Start the thread. Its up to the callers to queue methods to be run on that thread.
            m_runThread.Start();
        }
        
        public bool CanTerminate()
        {
        	bool terminate = false;
        	bool lockTaken = false;
            try
            {
				Monitor.Enter(m_locker, ref lockTaken);
                
                // No longer allow anything else to be added
				m_bPreparingForClose = true;

            	// Sets the closing flag first so Execute refuses new work, then reports whether
            	// all workers have finished.
            	terminate = (0 == m_workerThreads.Count);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(m_locker);
                }
            }
            
            return terminate;
        }

		public void Terminate()
		{
			if (!m_bClosed)
			{
				m_bClosed = true;
				
				// Closing the queue is meant to release the dispatcher from a blocking Dequeue so
				// it can see m_bClosed.
				m_waitingQ.Close();
				

				if (m_runThread != null)
				{
					if (m_joinTimeout != 0)
					{
						if (!m_runThread.Join(m_joinTimeout))
						{
							// After the timeout the dispatcher is aborted rather than waited on
							// further.
							m_runThread.Abort();
						}
					}
					else
					{
						m_runThread.Join();
					}
					
					m_runThread = null;
				}
				
				bool lockTaken = false;
				Thread[] workers = null;
				try
				{
					Monitor.Enter(m_locker, ref lockTaken);
					
					// Take the worker threads under the lock, then join them outside it
					workers = m_workerThreads.ToArray();
					m_workerThreads.Clear();
				}
				finally
				{
					if (lockTaken) 
					{
						Monitor.Exit(m_locker);
					}
				}

				for (int i = 0; i < workers.Length; i++)
				{
					if (workers[i] != null)
					{
						if (m_joinTimeout != 0)
						{
							// With a timeout, a worker still running after it is left running;
							// it is only removed from the list.
							workers[i].Join(m_joinTimeout);
						}
						else
						{
							workers[i].Join();
						}

						workers[i] = null;
					}
				}
			}
		}
		
		public void Execute(MethodToInvoke m, params object[] parms)
		{
			// Work submitted after Terminate or CanTerminate is silently dropped.
			if ((!m_bClosed) && (!m_bPreparingForClose))
			{
				m_waitingQ.Enqueue(new MethodMessage(m, parms));
			}
		}

        /// <summary>
        /// Called by the thread to execute the methods that have been queued to run from this thread..
        /// </summary>
        private void RunMethods()
        {
        	while(!m_bClosed)
        	{
        		// Takes a slot before dequeuing, so at most maxThreads methods run; ExecuteThread
        		// gives the slot back.
        		m_methodsSemaphore.WaitOne();

        		// This is needed because the close may be called at the same time as the dequeue.
				MethodMessage message = null;

                try
                {
                    message = m_waitingQ.Dequeue();
                }
                catch (InvalidOperationException)
                {
                    // Ignore.  It is acceptable but unlikely that if this
                    // is hit during close if this thread is closed at the same
                    // time as the destruction of all of its thread objects.
                    message = null;
                }

				// If the message is dropped here the slot taken above is released again.
				if ((null != message) && !m_bClosed && !m_bPreparingForClose)
				{
					// We dequeue a method and now we want to execute it on its own thread.
					Thread workerThread = new Thread(new ParameterizedThreadStart(ExecuteThread));
					workerThread.Name = "ManagedThreadPoolThread";
					message.RunningThread = workerThread;
					
					bool lockTaken = false;
					try
					{
                        Monitor.Enter(m_locker, ref lockTaken);
						// Registered before Start so the worker's own Remove can never run before
						// the Add.
						m_workerThreads.Add(workerThread);
					}
					finally
					{
						if (lockTaken)
						{
							Monitor.Exit(m_locker);

						}
					}

					workerThread.Start(message);
					
				}
				else
				{
					m_methodsSemaphore.Release();
				}
        	}
        }
        
        private void ExecuteThread(object argument)
        {
            if (!m_bClosed)
            {
                MethodMessage msg = argument as MethodMessage;
                // An exception from the method is contained here so the slot is still released and
                // the thread still removed from the list.
                try
                {
                    msg.Method(msg.Arguments);
                }
                catch (Exception)
                {
                }

                // After close the list belongs to Terminate, so workers leave it alone.
                if (!m_bClosed)
                {
                    bool lockTaken = false;
                    try
                    {
                        Monitor.Enter(m_locker, ref lockTaken);
                        m_workerThreads.Remove(((MethodMessage)argument).RunningThread);
                    }
                    finally
                    {
                        if (lockTaken)
                        {
                            Monitor.Exit(m_locker);
                        }
                    }
                }
            }
            
            try
			{
           	    // Alows us another thread to process another message
                m_methodsSemaphore.Release();
			}
			// The only exception we can get is a disposed of semaphore if we must
			// be shutting down the OCA Device Framework, so lets swallow it.
			catch (ObjectDisposedException)
			{
			}
        }
	}
}
