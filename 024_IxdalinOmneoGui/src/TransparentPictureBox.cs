using System;
using System.Windows.Forms;
using System.Drawing;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// Transparent picture box.
	/// </summary>
	public class TransparentPictureBox : Control
	{
		/// <summary>
		/// Win32 extended window style WS_EX_TRANSPARENT, added in CreateParams.
		/// </summary>
		private const int WS_EX_TRANSPARENT = 32;

		private Image m_image;

		////////////////////////////////////////////////////////////////////////
		public Image Image
		{
			get 
			{
				return m_image;
			}
			set 
			{
				m_image = value;
				// A null image keeps the current size and nothing is painted.
				if ( null != m_image )
				{
					this.Size = m_image.Size;
				}
				// Re-applies the window styles from CreateParams after each change.
				UpdateStyles();
			}
		}

		////////////////////////////////////////////////////////////////////////
		public TransparentPictureBox()
		{
			// Get rid of the Black text! 
			ForeColor = Color.Transparent; //the fore color is actually written.. Caption text (:
		}

		////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Create the control with a transparent extended window style
		/// </summary>
		protected override CreateParams CreateParams
		{
			get
			{
				CreateParams cp = base.CreateParams;

				// Enable the control to be transparent
				cp.ExStyle |= WS_EX_TRANSPARENT;

				return cp;
			}
		}

		////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Repaint when needed
		/// </summary>
		protected override void OnMove( EventArgs e )
		{
			// Repaint when it adjusts to a new place!
			base.OnMove( e );
			UpdateStyles();
		}

		////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// When the user resizes the control, repaint!
		/// </summary>
		protected override void OnSizeChanged( EventArgs e )
		{
			base.OnSizeChanged( e );
			UpdateStyles();
		}

		////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Paint that Sucka', so we can SEE IT! (=
		/// </summary>
		protected override void OnPaint( PaintEventArgs e )
		{
			// Centred with integer division. E.g. a 100x60 control and a 40x20 image draw at (30,
			// 20).
			if ( null != e && null != m_image )
			{
				// Paint our image centered in the control
				e.Graphics.DrawImage( m_image, Width / 2 - m_image.Width / 2, 
					Height / 2 - m_image.Height / 2);
			}
		}

		////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// NO THANKS; DON'T REPAINT EVERYTHING! Lol
		/// </summary>
		protected override void OnPaintBackground( PaintEventArgs pevent )
		{
			// NO THANK YOU..everything else, leave alone for speed
		}
	}
}
