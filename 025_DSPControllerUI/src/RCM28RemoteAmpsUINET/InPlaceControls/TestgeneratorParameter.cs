/*
 * Edits test-generator settings: the channel A and B enables, the frequency, the level, the mode,
 * and the on, solo and pre switches. SetParameter copies the value into prm and fills the controls
 * from it. The frequency and level boxes are normalised through freq and level, which write prm on
 * every step or edit. apply_Click copies the checkbox and mode states into prm only when Apply is
 * pressed, so GetParameter holds the text-box edits even if the dialog is closed another way.
 */
using DSPControllerUI;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace RCM28RemoteAmpsUINET.InPlaceControls
{
	/// <summary>
	/// TestgeneratorParameter.xaml の相互作用ロジック
	/// </summary>
	public partial class TestgeneratorParameter : Window
	{
		/// <summary>
		/// Value being edited; GetParameter returns it as it stands.
		/// </summary>
		GPIPRM_TESTGEN prm;

		public TestgeneratorParameter()
		{
			this.InitializeComponent();
		}

		// ダイアログを開くときに局面に応じたデフォルト値を設定する
		public void SetParameter(ref GPIPRM_TESTGEN p)
		{
			this.prm = p;

			// Bit 0x80 of the first mask byte turns on channel A, and 0x40 turns on channel B.
			if ((prm.channelmask[0] & 0x80) != 0)
				this.chaButton.IsChecked = true;
			if ((prm.channelmask[0] & 0x40) != 0)
				this.chbButton.IsChecked = true;

			// A frequency below 20 Hz, including 0, is shown and stored as 1000 Hz.
			if (prm.frequency >= 20.0f)
				freq(0, prm.frequency);
			else
				freq(0, 1000.0f);

			// Rounds the level to one decimal place and writes it back to prm.level.
			level(0, prm.level);
			modectrl.SelectedIndex = prm.mode;
			// Unlike solo and pre, this checkbox is set in both directions.
			if (prm.on == 0)
				enablectrl.IsChecked = false;
			else
				enablectrl.IsChecked = true;

			// Solo and pre boxes are only switched on here and keep their current state when the
			// flag is 0.
			if (prm.solo != 0)
				soloctrl.IsChecked = true;

			if (prm.pre != 0)
				prectrl.IsChecked = true;
		}

		public GPIPRM_TESTGEN GetParameter()
		{
			return prm;
		}

		//----------------------------------------------------------------------------
		// 文字列から数値を抽出
		//----------------------------------------------------------------------------
		bool GetGainFromString(ref string s, out float fval)
		{
			fval = 0;

			// エディット・ボックスに設定された文字列を数値に変換する
			string numStr = "";
			foreach (char c in s)
			{
				if (('0' <= c && c <= '9') || (c == '.' || c == ',' || c == '-'))
				{
					if (c == ',')
						numStr += '.';
					else
						numStr += c;
				}
				else if (c != ' ')
				{
					break;
				}
			}

			return float.TryParse(numStr, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval);
		}

		void level(int ch, float fval)
		{
			// Keeps one decimal place, so -12.34 is stored and shown as "-12.3 dBu".
			prm.level = (float)Math.Round(fval, 1);

			string s = prm.level.ToString(CultureInfo.InvariantCulture) + " dBu";
			this.levelctrl.Text = s;
		}

		private void level_ValueDown(object sender, RoutedEventArgs e)
		{
			int i = 0;
			float fval;
			string s = this.levelctrl.Text;
			if (GetGainFromString(ref s, out fval))
			{
				// 値を減らして書き戻す
				fval = fval - 1.0f;
				// Level range is -60..10 dBu, checked after the 1 dB step: 10 stepped up gives 11,
				// which is put back to 10.
				if (fval < -60.0f)
				{
					fval = -60.0f;
				}
				else if (fval > 10.0f)
				{
					fval = 10.0f;
				}
				level(i, fval);
			}
			else
			{
				// Text that cannot be parsed is replaced by the stored level.
				level(i, prm.level);
			}
		}
		private void level_ValueUp(object sender, RoutedEventArgs e)
		{
			int i = 0;
			float fval;
			string s = this.levelctrl.Text;
			if (GetGainFromString(ref s, out fval))
			{
				// 値を増やして書き戻す
				fval = fval + 1.0f;
				if (fval < -60.0f)
				{
					fval = -60.0f;
				}
				else if (fval > 10.0f)
				{
					fval = 10.0f;
				}
				level(i, fval);
			}
			else
			{
				level(i, prm.level);
			}
		}
		private void level_ValueChanged(object sender, RoutedEventArgs e)
		{
			int i = 0;
			float fval;
			string s = this.levelctrl.Text;
			if (GetGainFromString(ref s, out fval))
			{
				// 値の修正（エディットボックス内の値修正）
				if (fval < -60.0f)
				{
					fval = -60.0f;
				}
				else if (fval > 10.0f)
				{
					fval = 10.0f;
				}
				level(i, fval);
			}
			else
			{
				level(i, prm.level);
			}
		}

		//----------------------------------------------------------------------------
		// 文字列から数値を抽出
		//----------------------------------------------------------------------------
		bool GetFreqFromString(ref string s, out int ival)
		{
			ival = 0;

			int k = 0;

			// エディット・ボックスに設定された文字列を数値に変換する
			string numStr = "";
			foreach (char c in s)
			{
				// Minus is not accepted, so "-5" stops at once, leaves an empty string and fails
				// to parse.
				if (('0' <= c && c <= '9') || (c == '.' || c == ','))
				{
					if (c == ',')
						numStr += '.';
					else
						numStr += c;
				}
				else if (c == 'k' || c == 'K')
				{
					// A 'k' or 'K' ends the number and scales it by 1000: "1.5k" gives 1500.
					k = 1;					// Khz単位
					break;
				}
				else if (c != ' ')
				{
					// Any other character, such as the 'H' of " Hz", ends the number, so "440 Hz"
					// reads as 440.
					break;
				}
			}

			float fval = 0;
			if (float.TryParse(numStr, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval))
			{
				if (k == 1)
				{
					fval *= 1e3F;			// 単位変換
				}
				// Adding 0.5 before truncating rounds to the nearest hertz: 440.6 gives 441.
				ival = (int)(fval + 0.5F);
				return true;
			}

			return false;
		}

		void freq(int ch, float fval)
		{
			// prm keeps the exact value passed in, while the box shows it rounded to whole hertz.
			int ival = (int)(fval + 0.5F);
			prm.frequency = fval;

			string s = ival.ToString(CultureInfo.InvariantCulture);
			s += " Hz";

			this.freqctrl.Text = s;
		}

		private void freq_ValueDown(object sender, RoutedEventArgs e)
		{
			int i = 0;
			int ival;
			string s = this.freqctrl.Text;
			if (GetFreqFromString(ref s, out ival))
			{
				// 値を減らして書き戻す
				ival--;
				// Stepping down clamps to the 20 Hz floor: 20 steps to 19 and is put back to 20.
				if (ival < 20)
				{
					ival = 20;
				}
				freq(i, ival);
			}
			else
			{
				freq(i, prm.frequency);
			}
		}
		private void freq_ValueUp(object sender, RoutedEventArgs e)
		{
			int i = 0;
			int ival;
			string s = this.freqctrl.Text;
			if (GetFreqFromString(ref s, out ival))
			{
				// 値を増やして書き戻す
				ival++;
				// Stepping up clamps to the 20000 Hz ceiling.
				if (ival > 20000)
				{
					ival = 20000;
				}
				freq(i, ival);
			}
			else
			{
				freq(i, prm.frequency);
			}
		}
		private void freq_ValueChanged(object sender, RoutedEventArgs e)
		{
			int i = 0;
			int ival;
			string s = this.freqctrl.Text;
			if (GetFreqFromString(ref s, out ival))
			{
				// 値の修正（エディットボックス内の値修正）
				if (ival < 20)
				{
					ival = 20;
				}
				else if (ival > 20000)
				{
					ival = 20000;
				}
				// A typed value is clamped to 20..20000, so "30k" becomes "20000 Hz".
				freq(i, ival);
			}
			else
			{
				freq(i, prm.frequency);
			}
		}

		private void apply_Click(object sender, RoutedEventArgs e)
		{
			byte mask = 0;
			if (chaButton.IsChecked == true)
				mask |= (byte)Channel_bit.A_ENABLE;
			if (chbButton.IsChecked == true)
				mask |= (byte)Channel_bit.B_ENABLE;
			// The whole first mask byte is replaced, so bits other than the two channel enables
			// end up cleared.
			prm.channelmask[0] = mask;

			if (soloctrl.IsChecked == true)
				prm.solo = 1;
			else
				prm.solo = 0;

			if (prectrl.IsChecked == true)
				prm.pre = 1;
			else
				prm.pre = 0;

			if (enablectrl.IsChecked == true)
				prm.on = 1;
			else
				prm.on = 0;

			// Mode is stored as the combo box's selected index, matching how SetParameter restores
			// it.
			prm.mode = (byte)modectrl.SelectedIndex;

			this.DialogResult = true;
			this.Close();
		}

    }
}
