/*
 * Shows one channel's limiter as a three-point polyline on the diagram canvas, plus two LED-style
 * backgrounds for the limiter and thermal-limiter bypass states. All data lives in the shared
 * globaldevicedata object and is indexed by Channel. OnTimer reads dynamics, thermal bypass and
 * amplifier gain from the device, then UpdatePolyLine and UpdateLeds redraw from the cached
 * values. Copy and paste move an MDYNAMICS struct through the clipboard as raw marshalled bytes
 * under the format name "MDYNAMICS". Pasting also writes the struct back to the device.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using QuasaRel;
using System.Runtime.InteropServices;
using DSP;
using System.IO;



namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for MiniDynamicsControl.xaml
	/// </summary>
    
	public partial class MiniDynamicsControl : UserControl
	{
		/// <summary>
		/// Shared device state that the host assigns. The drawing paths check it for null, but the
		/// copy, paste and UpdateLeds paths use it directly.
		/// </summary>
		public DEVICE globaldevicedata;
        // int fingerprint - used when updating from the device
        private int fingerprint;

        /// <summary>
        /// Indexes dynamicsarray, amplifiergain and amplifiergainID, and is passed as the channel
        /// argument to every DeviceMessage call.
        /// </summary>
        public static readonly DependencyProperty ChannelProperty = DependencyProperty.Register("Channel",typeof(int), typeof(MiniDynamicsControl), new FrameworkPropertyMetadata());
		public int Channel
		{
			get { return (int)GetValue(ChannelProperty); }
			set { SetValue(ChannelProperty, value); }
		}
		public static readonly DependencyProperty FilterColorProperty = DependencyProperty.Register("FilterColor", typeof(Color), typeof(MiniDynamicsControl), new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeFilterColor)));
		public Color FilterColor
		{
			get { return (Color)GetValue(FilterColorProperty); }
			set { SetValue(FilterColorProperty, value); }
		}
		public static void ChangeFilterColor(DependencyObject source, DependencyPropertyChangedEventArgs e)
		{
			(source as MiniDynamicsControl).psingle.Stroke = new SolidColorBrush((Color)e.NewValue);
		}

		public static RoutedCommand CopyDynamicsCommand = new RoutedCommand("CopyDynamicsCommand",typeof(MiniDynamicsControl));
		public static RoutedCommand PasteDynamicsCommand = new RoutedCommand("PasteDynamicsCommand", typeof(MiniDynamicsControl));
		public void CopyDynamicsCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
		}
		public void CopyDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }
        public void CopyDynamicsCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
		{
        }
		public void CopyDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
        }
		public void PasteDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
            // Paste is offered only when the clipboard holds the custom format that
            // copydynamics_Click stores.
            e.CanExecute = Clipboard.ContainsData("MDYNAMICS");
        }
		public void PasteDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
            e.Handled = true;
        }
		public void PasteDynamics(ref MDYNAMICS dyn)
		{
			// The struct is stored first because the write passes the array element by ref, so any
			// data DeviceMessage returns lands in the cache before the redraw.
			globaldevicedata.dynamicsarray[Channel] = dyn;
			DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MDYNAMICS, Channel, 0, ref globaldevicedata.dynamicsarray[Channel]);
			UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
			UpdateLeds();
		}
        private void pastedynamics_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream ms = (MemoryStream)Clipboard.GetData("MDYNAMICS");
            // Returns without any change when the clipboard has no data under this format.
            if (ms == null) return;
            MDYNAMICS dyn = new MDYNAMICS();
            int size = Marshal.SizeOf(dyn);
            byte[] buffer = new byte[size];
            // If the stream holds fewer than size bytes, the rest of the buffer stays zero.
            ms.Read(buffer, 0, size);                    // copy stream to byte array
            IntPtr hptr = Marshal.AllocHGlobal(size);       // allocate buffer
            Marshal.Copy(buffer, 0, hptr, size);            // copy byte array to pointer to buffer
            // The bytes are whatever StructureToPtr produced on copy, so both sides depend on the
            // same marshalled MDYNAMICS layout.
            dyn = (MDYNAMICS)Marshal.PtrToStructure(hptr, typeof(MDYNAMICS));   // copy from pointer into struct
            Marshal.FreeHGlobal(hptr);
            PasteDynamics(ref dyn);
        }
        private void copydynamics_Click(object sender, RoutedEventArgs e)
        {
            MDYNAMICS dyn = new MDYNAMICS();
            int size = Marshal.SizeOf(dyn);
            dyn = globaldevicedata.dynamicsarray[Channel];
            Byte[] buffer = new Byte[size];
            MemoryStream ms = new MemoryStream(size);
            IntPtr hptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(dyn, hptr, true);
            Marshal.Copy(hptr, buffer, 0, size);
            ms.Write(buffer, 0, size);
            // Stores the data under the same format name that PasteDynamicsCommandCanExecute and
            // pastedynamics_Click look for.
            Clipboard.SetData("MDYNAMICS" , ms);
            Marshal.FreeHGlobal(hptr);
        }
       /// <summary>
        /// Constructor Method of MiniDynamicsControl Class
        /// </summary>
		public MiniDynamicsControl()
		{
			// All three points start at (1,1). InitializePolyline later moves point 2 to the far
			// corner, UpdatePolyLine moves points 1 and 2, and point 0 stays fixed.
			this.InitializeComponent();
            System.Windows.Point p = new System.Windows.Point(1,1);
            psingle.Points.Add(p);      // flat at unity gain
            psingle.Points.Add(p);      // threshold active
            psingle.Points.Add(p);      // knee
        }
		private void InitializePolyline(int w, int h)           // initialize display size
		{
			// For example, a 200x100 canvas places point 2 at (199,99).
			System.Windows.Point p = new System.Windows.Point(w - 1, h - 1);       // knee at full size - 1
			psingle.Points[2] = p;
		}
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Adding 0.5 before the int cast rounds the size to the nearest pixel. OnTimer(0, 0)
            // then redraws from cached data without reading the device.
            InitializePolyline((int)(diagram.ActualWidth + 0.5), (int)(diagram.ActualHeight + 0.5));
            OnTimer(0, 0);
        }

        private void UpdatePolyLine(double w, double h)     // given canvas dimensions & channel .dynamicarray, calculate display coordinates
        {
            double x,y;
            if (globaldevicedata == null) return;
            // Both coordinates use the ratio (threshold - gain + 19) / 40. For example, threshold
            // - gain = 1 gives 20/40 = 0.5, so x = 100 on a 200-wide canvas. Values of -19 or
            // below give x = 0 and are clamped to 1.
            x =( globaldevicedata.dynamicsarray[Channel].limiter.threshold - globaldevicedata.amplifiergain[Channel] +(19*1.0f)) / 40.0f * w;
            if (x < 1) x = 1;                                        // 1 to w-1 is the visible range
            else if (x > w - 1) x = w - 1;
            // Y uses the same ratio scaled by height, so the knee moves along the diagonal from
            // point 0.
            y = (globaldevicedata.dynamicsarray[Channel].limiter.threshold - globaldevicedata.amplifiergain[Channel] + (19 * 1.0f)) / 40.0f * h;
            if (y < 1.0) y = 1;                                     // 1 to h-1 is the visible range
            else if (y > h - 1) y = h - 1;
            // Point is a struct, so it is copied, changed and reassigned. Point 2 keeps its X from
            // InitializePolyline and takes the new Y. The same copy, given the new X, becomes
            // point 1, which makes the segment from point 1 to point 2 horizontal.
            System.Windows.Point pkn = psingle.Points[2];           // distribute current y-value along three points
            pkn.Y = y;
            psingle.Points[2] = pkn;
            pkn.X = x;
            psingle.Points[1] = pkn;
        }
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {

        }
		private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			// Redraws only when the canvas becomes visible and has been laid out; a width of 0
			// means no layout has happened yet.
			if ((bool)e.NewValue == true)
			{
				if (diagram.ActualWidth != 0)
				{
					OnTimer(0, 0);
				}
			}
		}
		private void UpdateLeds()
		{
			// limiter.bypass is tested as a bool, while thermolimiter.bypass is compared with 0.
			// Green marks a stage that is not bypassed.
			if (globaldevicedata.dynamicsarray[Channel].limiter.bypass) lim.Background = (Brush)FindResource("minicontrolgray");
			else lim.Background = (Brush)FindResource("minicontrolgreen");
			if (globaldevicedata.dynamicsarray[Channel].thermolimiter.bypass == 0)
				prot.Background = (Brush)FindResource("minicontrolgreen");
			else
				prot.Background = (Brush)FindResource("minicontrolgray");
		}
		/// <summary>
		/// lParam selects the mode: 0 redraws from the cache, a value equal to fingerprint reads
		/// only the gain, and any other value does a full read and becomes the new fingerprint.
		/// wParam is not used.
		/// </summary>
		public int OnTimer(int wParam, int lParam)             // always returns 0
		{
			bool dirty;
            if (globaldevicedata == null) return 0;
			if(lParam == 0)                                    // Direct Call from Window:  no need to read the device
			{
				UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
				UpdateLeds();
				return 0;
			}
			else if(fingerprint == lParam)                      // from gain.  do not read anything except gain!
			{
				dirty = false;

                // mr is a shared request block. Its idc is set to the channel's gain id, and the
                // current gain is written as 32 bits into the unmanaged memory at mr.lParam before
                // the FUNCTION call.
                globaldevicedata.mr.idc = globaldevicedata.amplifiergainID[Channel];
                globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
                globaldevicedata.mr.request = REQUESTTYPE.READ;
                // fval is set and ival is written, so the float travels through WriteInt32 and
                // ReadInt32 as a 32-bit value.
                SingleInt32Union uflin = new SingleInt32Union();
                uflin.fval = globaldevicedata.amplifiergain[Channel];
                System.Runtime.InteropServices.Marshal.WriteInt32(globaldevicedata.mr.lParam, uflin.ival);
                // A return of 1 counts as new data. Any other result leaves the cached gain
                // unchanged and skips the redraw.
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, Channel, 0, ref globaldevicedata.mr) == 1)
                {
                    uflin.ival = System.Runtime.InteropServices.Marshal.ReadInt32(globaldevicedata.mr.lParam);
                    globaldevicedata.amplifiergain[Channel] = uflin.fval;
                    dirty = true;
                }
                if (dirty)
                {
                    UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
                    UpdateLeds();
                }
                return 0;
			}
			// The fingerprint is set before the reads, so the next call with the same lParam takes
			// the gain-only branch even if these reads fail.
			fingerprint = lParam;                               // set the fingerprint; 
			dirty = false;
			if(DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, DATATYPE.MDYNAMICS, Channel, 0, ref globaldevicedata.dynamicsarray[Channel]) == 1)
			{
				dirty = true;
			}
			// This read runs after the whole-struct read, so its result replaces the
			// thermolimiter.bypass value that came in with the struct.
			if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.TEMPLIMITERBYPASS, Channel, 0, ref globaldevicedata.dynamicsarray[Channel].thermolimiter.bypass) == 1)
			{
				dirty = true;
			}
            // Same gain request as in the gain-only branch above.
            globaldevicedata.mr.idc = globaldevicedata.amplifiergainID[Channel];
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            SingleInt32Union uflout = new SingleInt32Union();
            uflout.fval = globaldevicedata.amplifiergain[Channel];
            System.Runtime.InteropServices.Marshal.WriteInt32(globaldevicedata.mr.lParam, uflout.ival);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, Channel, 0, ref globaldevicedata.mr) == 1)
            {
                uflout.ival = System.Runtime.InteropServices.Marshal.ReadInt32(globaldevicedata.mr.lParam);
                globaldevicedata.amplifiergain[Channel] = uflout.fval;
                dirty = true;
            }
            // Redraws if any of the three reads returned 1.
            if (dirty)
            {
                UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
                UpdateLeds();
            }
           return 0;
		}
	}
}
