/*
 * Implements the dispose pattern: Dispose() calls Dispose(true) and then suppresses finalization,
 * the finalizer calls Dispose(false), and Disposed turns true once Dispose(bool) reaches this base
 * implementation, which subclasses can override.
 */
using System;

namespace Ixdalin.Omneo.Helpers
{
	[CLSCompliant(true)]
	public class BaseClass : IDisposable
	{
		bool m_bDisposed = false;
        protected bool Disposed
        {
            get { return m_bDisposed; }
        }

        #region Constructors/Destructors

        protected BaseClass()
		{
			// Empty
		}

		~BaseClass()
		{
			Dispose( false );
		}

		#endregion

		#region Public Methods

		public void Dispose()
		{
			Dispose( true );
			GC.SuppressFinalize(this);
		}

		#endregion

		#region Protected Methods

		protected virtual void Dispose(bool disposing)
		{
			if( !m_bDisposed )
			{
				m_bDisposed = true;
			}
		}

		#endregion
	}
}
