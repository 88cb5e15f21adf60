/*
 * Shows a device's state-flag word as checkboxes and writes the checked states back into it as
 * single bits. The constructor ties each checkbox to the bit index that its position in one of
 * three arrays stands for: device bits, one input bit per channel and output bits per channel, for
 * two channels. SetParameter must run first, because it stores the incoming value in prm.
 * GetParameter then starts from that stored value and overwrites only the bits that have a
 * checkbox, so every other bit keeps the value it came in with.
 */
using DSPControllerUI;
using System.Windows;
using System.Windows.Controls;

namespace RCM28RemoteAmpsUINET.InPlaceControls
{
	/// <summary>
	/// StateFlagParameterDialog.xaml の相互作用ロジック
	/// </summary>
	public partial class StateFlagParameterDialog : Window
	{
		/// <summary>
		/// Holds the value from SetParameter; GetParameter edits its bits in place and returns it.
		/// </summary>
		GPOPRM_STATEFLAGS prm;

		/// <summary>
		/// Indexed by device bit number; slots with no checkbox stay null and are skipped by both
		/// transfer loops.
		/// </summary>
		CheckBox[] deviceflagctrls = new CheckBox[24];
		/// <summary>
		/// First index is the channel (0 or 1), second the input bit number.
		/// </summary>
		CheckBox[,] inputflagctrls = new CheckBox[2, 1];
		/// <summary>
		/// First index is the channel (0 or 1), second the output bit number; unmapped bit
		/// positions stay null.
		/// </summary>
		CheckBox[,] outputflagctrls = new CheckBox[2, 18];

		public StateFlagParameterDialog()
		{
			this.InitializeComponent();

			// Each enum value gives the array slot, so the checkbox in slot i drives bit i of
			// prm.device.
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.PUSH_TO_MAIC] = this.d1;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.PUSH_TO_PRE] = this.d8;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.CUE_MASTER_DIN] = this.d2;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.CUE_MASTER_A] = this.d9;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.CUE_MASTER_B] = this.d3;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.CUE_MASTER_A_DBU] = this.d10;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.CUE_MASTER_B_DBU] = this.d4;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.LIMITTER_LINK] = this.d11;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.ALL_OUTPUT_SENDPEAK] = this.d5;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.ALL_INPUT_SENDPEAK] = this.d12;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.PREFADER_SENDPEAK] = this.d6;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.SURROUND_DECODER] = this.d13;
			deviceflagctrls[(int)GPOPRM_STATEFLAGS.device_bit.PHANTOM_A] = this.d7;

			inputflagctrls[0, (int)GPOPRM_STATEFLAGS.input_bit.PHASE_REVERSE] = this.in11;
			inputflagctrls[1, (int)GPOPRM_STATEFLAGS.input_bit.PHASE_REVERSE] = this.in21;

			outputflagctrls[0, (int)GPOPRM_STATEFLAGS.output_bit.MUTE] = this.out11;
			outputflagctrls[1, (int)GPOPRM_STATEFLAGS.output_bit.MUTE] = this.out12;
			outputflagctrls[0, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX] = this.out21;
			outputflagctrls[1, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX] = this.out22;
			outputflagctrls[0, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_AREA_A_M] = this.out31;
			outputflagctrls[1, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_AREA_A_M] = this.out32;
			outputflagctrls[0, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_AREA_A_S] = this.out41;
			outputflagctrls[1, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_AREA_A_S] = this.out42;
			outputflagctrls[0, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_AREA_B_M] = this.out51;
			outputflagctrls[1, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_AREA_B_M] = this.out52;
			outputflagctrls[0, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_AREA_B_S] = this.out61;
			outputflagctrls[1, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_AREA_B_S] = this.out62;
			outputflagctrls[0, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_MASTER_A] = this.out71;
			outputflagctrls[1, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_MASTER_A] = this.out72;
			outputflagctrls[0, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_MASTER_B] = this.out81;
			outputflagctrls[1, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_MASTER_B] = this.out82;
			outputflagctrls[0, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_PRE] = this.out91;
			outputflagctrls[1, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_PRE] = this.out92;
			outputflagctrls[0, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_2TR] = this.outa1;
			outputflagctrls[1, (int)GPOPRM_STATEFLAGS.output_bit.CUEMIX_2TR] = this.outa2;
		}



		/// <summary>
		/// Writes each mapped checkbox back as one bit: checked sets it, unchecked or indeterminate
		/// (IsChecked not true) clears it.
		/// </summary>
		public GPOPRM_STATEFLAGS GetParameter()
		{
			for (int i = 0; i < this.deviceflagctrls.Length; ++i)
			{
				// A null slot means that bit has no checkbox, so the bit keeps the value
				// SetParameter stored.
				if (this.deviceflagctrls[i] == null)
					continue;

				if (this.deviceflagctrls[i].IsChecked == true)
					BIT.setonebit(ref prm.device, i, true);
				else
					BIT.setonebit(ref prm.device, i, false);
			}
			for (int ch = 0; ch < 2; ++ch)
			{
				// Length of a 2-D array counts every element, so halving it gives the per-channel
				// count: 2/2 = 1 input bit, 36/2 = 18 output bits.
				for (int i = 0; i < this.inputflagctrls.Length / 2; ++i)
				{
					if (this.inputflagctrls[ch, i] == null)
						continue;

					if (this.inputflagctrls[ch, i].IsChecked == true)
						BIT.setonebit(ref prm.channel[ch].ic, i, true);
					else
						BIT.setonebit(ref prm.channel[ch].ic, i, false);
				}
			}
			for (int ch = 0; ch < 2; ++ch)
			{
				for (int i = 0; i < this.outputflagctrls.Length / 2; ++i)
				{
					if (this.outputflagctrls[ch, i] == null)
						continue;

					if (this.outputflagctrls[ch, i].IsChecked == true)
						BIT.setonebit(ref prm.channel[ch].oc, i, true);
					else
						BIT.setonebit(ref prm.channel[ch].oc, i, false);
				}
			}

			return prm;
		}

		/// <summary>
		/// Copies p into prm, then ticks the checkbox of every bit that is set in p.
		/// </summary>
		public void SetParameter(ref GPOPRM_STATEFLAGS p)
		{
			this.prm = p;

			for (int i = 0; i < this.deviceflagctrls.Length; ++i)
			{
				if (this.deviceflagctrls[i] == null)
					continue;

				// Only turns boxes on; where the bit is clear, the box keeps the state it already
				// has.
				if (BIT.getonebit(ref p.device, i))
					this.deviceflagctrls[i].IsChecked = true;
			}
			for (int ch = 0; ch < 2; ++ch)
			{
				for (int i = 0; i < this.inputflagctrls.Length / 2; ++i)
				{
					if (this.inputflagctrls[ch, i] == null)
						continue;
					if (BIT.getonebit(ref p.channel[ch].ic, i))
						this.inputflagctrls[ch, i].IsChecked = true;
				}
			}
			for (int ch = 0; ch < 2; ++ch)
			{
				for (int i = 0; i < this.outputflagctrls.Length / 2; ++i)
				{
					if (this.outputflagctrls[ch, i] == null)
						continue;
					if (BIT.getonebit(ref p.channel[ch].oc, i))
						this.outputflagctrls[ch, i].IsChecked = true;
				}
			}
		}

		private void apply_Click(object sender, RoutedEventArgs e)
		{
			// Setting DialogResult to true lets the caller tell Apply apart from closing the
			// window by other means.
			this.DialogResult = true;
			this.Close();
		}

	}
}
