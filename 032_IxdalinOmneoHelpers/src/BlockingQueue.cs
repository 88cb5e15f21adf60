/*
 * Hands items between threads through a Queue<T>. Enqueue, Dequeue, Clear and Contains all lock
 * one private object, and Dequeue waits on that object's monitor until an item arrives, the
 * timeout passes or Close is called. Close marks the queue closed, discards queued items and wakes
 * every waiter, whose Dequeue then throws. The finalizer also calls Close.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace Ixdalin.Omneo.Helpers
{
	public class BlockingQueue<T> : Queue<T>
	{
		private bool m_open;
		private object m_syncRoot = new object();

		public BlockingQueue(IEnumerable<T> collection) : base(collection)
		{
			m_open = true;
		}

		public BlockingQueue(int capacity) : base(capacity)
		{
			m_open = true;
		}

		public BlockingQueue()
		{
			m_open = true;
		}

		~BlockingQueue()
		{
			Close();
		}

		#region Hide non-blocking collection members from published interface
		public new void Clear()
		{
			lock ( m_syncRoot )
			{
				base.Clear();
			}
		}
		#endregion

		public void Close()
		{
			lock ( m_syncRoot )
			{
				m_open = false;
				base.Clear();
				Monitor.PulseAll(m_syncRoot);
			}
		}

		public T Dequeue()
		{
			return Dequeue(Timeout.Infinite);
		}

		public object Dequeue(TimeSpan timeout)
		{
			return Dequeue((int)timeout.TotalMilliseconds);
		}

		public T Dequeue(int timeout)
		{
			lock ( m_syncRoot )
			{
				// Loops rather than waiting once, because the thread that Pulse wakes may find the
				// item already taken by another consumer; each pass waits the full timeout again.
				while ( m_open && 0 == Count )
				{
					if ( Monitor.Wait(m_syncRoot, timeout) == false )
					{
						throw new InvalidOperationException("Timeout");
					}
				}
				
				if ( m_open )
				{
					return base.Dequeue();
				}
				
				throw new InvalidOperationException("Queue Closed");
			}
		}

		public void Enqueue(T obj)
		{
			lock ( m_syncRoot )
			{
				base.Enqueue(obj);
				Monitor.Pulse(m_syncRoot);
			}
		}

		public new bool Contains(T obj)
		{
			bool contains = false;
			
			lock ( m_syncRoot )
			{
				contains = base.Contains(obj);
			}
			
			return contains;
		}

		public bool Closed
		{
			get { return !m_open; }
		}
	}
}
