using System;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Drawing;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// A picture that is transparent for the UI e.g., mouse clicks
	/// are not handled by this control but passed to the layer below
	/// </summary>
	public class TransparentPictureBox : System.Windows.Forms.Control
	{
		/// <summary>
		/// Win32 extended window style, OR'd into ExStyle so windows beneath paint first and show
		/// through.
		/// </summary>
		private const int WS_EX_TRANSPARENT = 0x20;

		/// <summary>
		/// The image drawn by this picture box
		/// </summary>
		private System.Drawing.Image m_image;
		public System.Drawing.Image Image
		{
			get { return m_image; }
			set
			{
				m_image = value;
				// A null image keeps the current size.
				if ( null != m_image )
				{
					// We could be clever here and make this control the same
					// size as its image unless the image is bigger than our
					// dialog. But we'll keep things simple...
					Size = m_image.Size;
				}
				// Reapplies CreateParams so the transparent style holds after a change.
				UpdateStyles();
			}
		}


		/// <summary>
		/// Constructor
		/// </summary>
		public TransparentPictureBox() : base()
		{
			// A crafty trick to stop a control from clearing any transparent
			// pixels in its own image, essentially making the control opaque,
			// is to ask it to use a color that will not be there in out image
			ForeColor = Color.Transparent;
		}

		/// <summary>
		/// Override the default parameters. In particular we want :
		/// 1. To ensure this control is really transparent, and the area
		///	   behind it DOES get updated, and not once as a black rectangle
		/// 2. To ensure the mouse clicks reach whatever window is at the bottom
		/// </summary>
		protected override CreateParams CreateParams
		{
			// The getter feeds native window creation, so direct callers need unmanaged code
			// permission.
			[SecurityPermissionAttribute( SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.UnmanagedCode )]
			get 
			{
				CreateParams cp = base.CreateParams;
				cp.ExStyle |= WS_EX_TRANSPARENT;
				return cp;
			}
		}

		/// <summary>
		/// Override the default. Some user-defined controls may want to know
		/// if a control's been moved
		/// </summary>
		protected override void OnMove( EventArgs e )
		{
			base.OnMove( e );
			UpdateStyles();
		}

		/// <summary>
		/// Override the default. Some user-defined controls may want to know
		/// if a control's been resized.
		/// </summary>
		protected override void OnSizeChanged( EventArgs e )
		{
			base.OnSizeChanged( e );
			UpdateStyles();
		}

		/// <summary>
		/// Called whenever the control need to be repainted.
		/// </summary>
		/// <param name="e">The event arguments that stores the context.</param>		
		protected override void OnPaint( PaintEventArgs e )
		{
			// Integer centering. A 200-wide control with a 50-wide image draws at 100 - 25 = 75.
			// An image larger than the control gets a negative offset and is cropped on both
			// sides.
			if ( null != m_image )
			{
				// Center the image in our "transparent" control
				e.Graphics.DrawImage( m_image,
					Width / 2 - m_image.Width / 2,
					Height / 2 - m_image.Height / 2 );
			}
		}

		/// <summary>
		/// Override OnPaintBackground method event to prevent it from painting its background.
		/// </summary>
		/// <param name="pevent">The <see cref="T:System.Windows.Forms.PaintEventArgs"/> that contains the event data.</param>
		protected override void OnPaintBackground( PaintEventArgs pevent )
		{
			/* don't do anything in here to prevent the background from being drawn. */
		}
	}
}
