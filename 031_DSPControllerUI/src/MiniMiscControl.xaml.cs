/*
 * Shows and edits one output channel of a DSP device: mute, a level readout, four LED
 * configuration flags and a text description, all held in the shared DEVICE object and indexed by
 * Channel. A periodic caller drives OnTimer: lParam 0 redraws from cached values, and a changed
 * nonzero lParam re-reads mute, description, level and LED flags from the device. User edits
 * update the cache, write to the device and redraw only when the write returns 1. Copy and paste
 * move a whole channel's settings through the clipboard as the raw bytes of a marshalled
 * OUTPUTCHANNEL structure. Paste hands those parts to sibling controls of the same channel.
 */
#pragma warning disable 1591

namespace DSPControllerUI
{
	using System;
	using System.IO;
	using System.Linq;
	using System.Text;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Input;
	using System.Runtime.InteropServices;

	/// <summary>
	/// Interaction logic for MiniMiscControl.xaml
	/// </summary>
	public partial class MiniMiscControl : UserControl
	{
		/// <summary>
		/// Native entry point that loads speaker settings for a channel number. The imp button
		/// calls it.
		/// </summary>
		[DllImport("DeviceLibrary", EntryPoint = "LoadSpeakersettings")]
		static extern Int32 LoadSpeakersettings(Int64 h, Int32 chan);

		/// <summary>
		/// Bound to the native ExportSpeakersetting entry. Used by the exp button.
		/// </summary>
		[DllImport("DeviceLibrary", EntryPoint = "ExportSpeakersetting")]
		static extern Int32 SaveSpeakersettings(Int64 h, Int32 chan);

		#region Dependency Properties
		/// <summary>
		/// Zero-based channel index into every per-channel array of globaldevicedata. The label
		/// shows it plus one.
		/// </summary>
		public static readonly DependencyProperty ChannelProperty = DependencyProperty.Register("Channel", typeof(Int32), typeof(MiniMiscControl), new FrameworkPropertyMetadata());
		#endregion
		#region Commands
		public static System.Windows.Input.RoutedCommand CopyOutputChannelCommand = new System.Windows.Input.RoutedCommand("CopyOutputChannelCommand", typeof(MiniMiscControl));
		public static System.Windows.Input.RoutedCommand PasteOutputChannelCommand = new System.Windows.Input.RoutedCommand("PasteOutputChannelCommand", typeof(MiniMiscControl));
		#endregion
		#region local data
		/// <summary>
		/// lParam of the last OnTimer call that read from the device. A repeat of the same value
		/// skips the reads.
		/// </summary>
		UInt32 fingerprint;
		/// <summary>
		/// Cleared while controls are set from code, so their Checked/Unchecked handlers do not
		/// write back to the device.
		/// </summary>
		private bool enable_events = true;
		public DEVICE globaldevicedata;
		public string description = "";
		/// <summary>
		/// Request block for the description write. Its lParam is a 64-byte unmanaged buffer
		/// created once in Loaded and reused for every write.
		/// </summary>
		MREQUEST mr = new MREQUEST();
		#endregion
		public MiniMiscControl()
		{
			this.InitializeComponent();
		}
		void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			// The keyword is built from Channel + 1, so channel index 0 addresses
			// "Ch1.Description".
			mr.type = MDATATYPE.TYPE_STRING;
			mr.idc = 0;
			mr.pszKeyword = "Ch" + (Channel + 1).ToString() + ".Description"; 
			// Loaded can run more than once. The check keeps a second buffer from being allocated.
			if (mr.lParam == IntPtr.Zero)
				mr.lParam = Marshal.AllocHGlobal(64);
			chnr.Content = (Channel + 1).ToString();
		}
		private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			if ((Boolean)e.NewValue == true)
			{
				// Refreshes from cached data only when the control has a nonzero Width.
				if (this.Width != 0)
				{
					OnTimer(0, 0);
				}
			}
		}
		private void description_PreviewKeyDown(object sender, KeyEventArgs e)
		{
			Int32 flag;
			// Return or Tab commits the edit. Escape discards it. Both mark the key handled so it
			// does not move focus or reach the TextBox.
			if ((e.Key == Key.Return) || (e.Key == Key.Tab))
			{
				e.Handled = true;
				mr.request = REQUESTTYPE.WRITE;
				// The appended '\0' terminates the native string; the copy length is the encoded
				// byte count, capped at the 64-byte buffer.
				string s = descriptionlabel.Text + '\0';
				byte[] bytes = DEVICE.enc.GetBytes(s);
				// When the encoded text is longer than 64 bytes, byte 63 is zeroed so the
				// truncated copy still ends in a terminator.
				if (bytes.Length > 64) bytes[63] = 0;
				Marshal.Copy(bytes, 0, mr.lParam, Math.Min(bytes.Length, 64));
				flag = DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref mr);
				if (flag == 1)
				{
					// On success the buffer is read back as an ANSI string, so the label and cache
					// show what the native side left there.
					string title = Marshal.PtrToStringAnsi(mr.lParam);
					description = title;
					descriptionlabel.Text = title;
				}
			}
			else
				if (e.Key == Key.Escape)
				{
					e.Handled = true;
					// Restores the last committed or device-read description.
					descriptionlabel.Text = description;
				}
		}
		private void description_LostFocus(object sender, RoutedEventArgs e)
		{
		}
		private void imp_Click(object sender, RoutedEventArgs e)
		{
			int chanNr;
			// Both import and export take the channel number from Tag, not from Channel.
			chanNr = Int32.Parse(this.Tag.ToString());
			LoadSpeakersettings(globaldevicedata.hdev, chanNr);
		}
		private void exp_Click(object sender, RoutedEventArgs e)
		{
			int chanNr;
			chanNr = Int32.Parse(this.Tag.ToString());
			SaveSpeakersettings(globaldevicedata.hdev, chanNr);
		}
		private void mute_Checked(object sender, RoutedEventArgs e)
		{
			if (enable_events == true)
			{
				globaldevicedata.mute[Channel] = 1;
				if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.MUTE, Channel, 0, ref globaldevicedata.mute[Channel]) == 1)
				{
					// Re-applies the device's resulting value through SetMute, which suppresses
					// this handler re-firing.
					this.SetMute(Convert.ToBoolean(globaldevicedata.mute[Channel]));
				}
			}
		}

		private void mute_Unchecked(object sender, RoutedEventArgs e)
		{
			if (enable_events == true)
			{
				globaldevicedata.mute[Channel] = 0;
				if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.MUTE, Channel, 0, ref globaldevicedata.mute[Channel]) == 1)
				{
					this.SetMute(Convert.ToBoolean(globaldevicedata.mute[Channel]));
				}
			}
		}
		public int Channel
		{
			get
			{
				return (int)GetValue(ChannelProperty);
			}
			set
			{
				SetValue(ChannelProperty, value);
				// Values set through XAML or bindings go straight to SetValue and skip this
				// setter, so Loaded writes the label as well.
				chnr.Content = (Channel+1).ToString();
			}
		}
		
		private void SetMute(bool b)
		{
			enable_events = false;
			mute.IsChecked = b;
			enable_events = true;
		}
		
		public void SetLevel(float f)
		{
			level.Content = f.ToString("F01", System.Globalization.CultureInfo.InvariantCulture);
		}
		
		public void SetLeds()
		{
			enable_events = false;
			// Bits 0x8, 0x4, 0x2 and 0x1 map to sub, lo, mid and hi. For example, configled 0x9
			// checks sub and hi.
			sub.IsChecked = (globaldevicedata.configled[Channel] & 0x8) != 0;
			lo.IsChecked = (globaldevicedata.configled[Channel] & 0x4) != 0;
			mid.IsChecked = (globaldevicedata.configled[Channel] & 0x2) != 0;
			hi.IsChecked = (globaldevicedata.configled[Channel] & 0x1) != 0;
			enable_events = true;
		}

		public int OnTimer(int wParam, int lParam)
		{
			// Returns 0 on every path. A null device object means nothing is drawn.
			if (globaldevicedata == null) return 0;
			if (lParam == 0)
			{
				SetMute(Convert.ToBoolean(globaldevicedata.mute[Channel]));
				SetLevel(globaldevicedata.level[Channel]);
				descriptionlabel.Text = description;
				SetLeds();
				return 0;
			}

			if (fingerprint == (UInt32)lParam) return 0;
			fingerprint = (UInt32)lParam;

			if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.MUTE, Channel, 0, ref globaldevicedata.mute[Channel]) == 1)
			{
				SetMute(Convert.ToBoolean(globaldevicedata.mute[Channel]));
			}

			// Length 0 clears the shared builder. The current description is appended, then Length
			// 64 pads with '\0' so the native read gets a 64-character buffer.
			globaldevicedata.sb.Length = 0;
			globaldevicedata.sb.Append(description);
			globaldevicedata.sb.Length = 64;
			if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.DESCRIPTION, Channel, 0, globaldevicedata.sb) == 1)
			{
				description = globaldevicedata.sb.ToString();
				descriptionlabel.Text = description;
			}

			if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.LEVEL, Channel, 0, ref globaldevicedata.level[Channel]) == 1)
			{
				SetLevel(globaldevicedata.level[Channel]);
			}

			if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.CONFIGLEDS, Channel, 0, ref globaldevicedata.configled[Channel]) == 1)
			{
				SetLeds();
			}
			return 0;
		}

		private void hi_Checked(object sender, RoutedEventArgs e)
		{
			if (enable_events == false) return;
			int bit;
			// Tag holds the bit index, so Tag 2 gives 0x4. The handler reads IsChecked, so one
			// method serves both check and uncheck.
			bit = (1 << Int32.Parse((sender as CheckBox).Tag.ToString()));
			if ((sender as CheckBox).IsChecked == true)
			{
				globaldevicedata.configled[Channel] = (int)(globaldevicedata.configled[Channel] | bit);
			}
			else
			{
				//unchecked
				bit = (~bit & 0xf);
				globaldevicedata.configled[Channel] = (int)(globaldevicedata.configled[Channel] & bit);
			}
			if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.CONFIGLEDS, Channel, 0, ref globaldevicedata.configled[Channel]) == 1)
			{
				SetLeds();
			}
		}
		public void EnableLedConfiguration(bool b)
		{
			hi.IsEnabled = mid.IsEnabled = lo.IsEnabled = sub.IsEnabled = b;
		}

		/* Handlers für Context Menü */

		public void CopyChannelCommandPreviewCanExecute(object sender, System.Windows.Input.CanExecuteRoutedEventArgs e)
		{
		}
		public void CopyChannelCommandCanExecute(object sender, System.Windows.Input.CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}
		public void CopyChannelCommandPreviewExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
		{
		}
		public void CopyChannelCommandExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
		{
		}
		public void PasteChannelCommandCanExecute(object sender, System.Windows.Input.CanExecuteRoutedEventArgs e)
		{
			// Paste is offered only when the clipboard holds data in the format that
			// copychannel_Click writes.
			e.CanExecute = System.Windows.Clipboard.ContainsData("OUTPUTCHANNELDATA");
		}
		public void PasteChannelCommandExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
		{
			e.Handled = true;
		}
		private void pastechannel_Click(object sender, RoutedEventArgs e)
		{
			DSP.OUTPUTCHANNEL o;
			// The clipboard payload is read as a MemoryStream holding exactly
			// Marshal.SizeOf(OUTPUTCHANNEL) bytes, as written by copy.
			MemoryStream d = (MemoryStream)System.Windows.Clipboard.GetData("OUTPUTCHANNELDATA");
			if (d == null) return;
			o = new DSP.OUTPUTCHANNEL();
			Int32 l = Marshal.SizeOf(o);
			Byte[] b = new Byte[l];
			d.Read(b, 0, l);
			IntPtr ptr = Marshal.AllocHGlobal(l);
			Marshal.Copy(b, 0, ptr, l);
			// The bytes pass through unmanaged memory so PtrToStructure can rebuild the struct,
			// including its marshalled arrays and string.
			o = (DSP.OUTPUTCHANNEL)Marshal.PtrToStructure(ptr, typeof(DSP.OUTPUTCHANNEL));
			Marshal.FreeHGlobal(ptr);

			// EQ, delay, crossover, dynamics and FIR parts go to the sibling mini controls for
			// this same Channel, which handle their own device writes.
			globaldevicedata.mainwindow.signalflowwindow.minichanneleq[Channel].PasteEQ(ref o.channeleqb);
			globaldevicedata.mainwindow.signalflowwindow.minichanneldelay[Channel].PasteDelay(ref o.channelmdly);

			globaldevicedata.mainwindow.signalflowwindow.minilinearrayeq[Channel].PasteEQ(ref o.arrayeqb);
			globaldevicedata.mainwindow.signalflowwindow.minilinearraydelay[Channel].PasteDelay(ref o.arraymdly);
			
			globaldevicedata.mainwindow.signalflowwindow.minixover[Channel].PasteXOver(ref o.xov);
			globaldevicedata.mainwindow.signalflowwindow.minidynamics[Channel].PasteDynamics(ref o.dynamics);
			globaldevicedata.mainwindow.signalflowwindow.minifir[Channel].PasteFir(ref o.firparameter);
			
			globaldevicedata.level[Channel] = o.level;
			if(DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.LEVEL,Channel,0,ref globaldevicedata.level[Channel]) == 1)
			{
				SetLevel(globaldevicedata.level[Channel]);
			}
			
			globaldevicedata.configled[Channel] = o.configleds;
			if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.CONFIGLEDS, Channel, 0, ref globaldevicedata.configled[Channel]) == 1)
			{
				SetLeds();
			}

			// The description is sent through the shared 64-character builder, the same way
			// OnTimer reads it.
			description = o.description;
			globaldevicedata.sb.Length = 0;
			globaldevicedata.sb.Append(description);
			globaldevicedata.sb.Length = 64;
			if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.DESCRIPTION, Channel, 0, globaldevicedata.sb) == 1)
			{				
				description = globaldevicedata.sb.ToString();
				descriptionlabel.Text = description;
			}
		}

		private void copychannel_Click(object sender, RoutedEventArgs e)
		{
			DSP.OUTPUTCHANNEL o;
			o = new DSP.OUTPUTCHANNEL();
			o.channeleqb.nrofeq = (byte)6;
			// The EQ arrays get 10 slots, but only the first nrofeq entries are filled from the
			// device cache (6 for channel EQ, 5 for array EQ).
			o.channeleqb.eqs = new DSP.EQPARAMETER[10];
			for (int i = 0; i < 6; i++)
			{
				o.channeleqb.eqs[i] = globaldevicedata.channeleqarray[Channel, i].eq;
			}

			o.arrayeqb.nrofeq = (byte)5;
			o.arrayeqb.eqs = new DSP.EQPARAMETER[10];
			for (int i = 0; i < 5; i++)
			{
				o.arrayeqb.eqs[i] = globaldevicedata.linearrayeqarray[Channel, i].eq;
			}

			o.channelmdly = globaldevicedata.channeldelay[Channel];
			o.arraymdly = globaldevicedata.linearraydelay[Channel];
			o.xov = globaldevicedata.xoverarray[Channel].xoverex;
			o.dynamics = globaldevicedata.dynamicsarray[Channel];
			o.firparameter = globaldevicedata.firparameter[Channel];
			o.level = globaldevicedata.level[Channel];
			o.description = description;
			o.configleds = globaldevicedata.configled[Channel];

			// The struct is flattened to bytes through unmanaged memory so the clipboard holds a
			// plain byte stream that paste can marshal back.
			Int32 size = Marshal.SizeOf(o);
			Byte[] bytes = new Byte[size];
			MemoryStream m = new MemoryStream(size);
			IntPtr ptr = Marshal.AllocHGlobal(size);

			// The unmanaged block is newly allocated and uninitialised, so passing false keeps
			// StructureToPtr from freeing contents that are not there.
			Marshal.StructureToPtr(o, ptr, false);
			Marshal.Copy(ptr, bytes, 0, size);
			m.Write(bytes, 0, size);
			System.Windows.Clipboard.SetData("OUTPUTCHANNELDATA", m);
			Marshal.FreeHGlobal(ptr);
		}
	}
}
