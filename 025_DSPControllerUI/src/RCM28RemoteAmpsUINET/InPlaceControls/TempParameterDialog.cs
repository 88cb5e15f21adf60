/*
 * Edits a temperature in a text box with step-up and step-down buttons and keeps the result in
 * prm.celsius. Every path reads the box text, clamps the value to -60..100, and passes it through
 * fvalue, which rounds it to a whole degree, shows it with " °" and stores it in prm. If the text
 * cannot be parsed, the value in prm is shown again, so the box always ends up holding a valid
 * value.
 */
using DSPControllerUI;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace RCM28RemoteAmpsUINET.InPlaceControls
{
	/// <summary>
	/// TempParameterDialog.xaml の相互作用ロジック
	/// </summary>
	public partial class TempParameterDialog : Window
	{
		GPOPRM_TEMP prm;

		public TempParameterDialog()
		{
			this.InitializeComponent();
		}

		//----------------------------------------------------------------------------
		// 文字列から数値を抽出
		//----------------------------------------------------------------------------
		bool GetFloatFromString(ref string s, out float fval)
		{
			// エディット・ボックスに設定された文字列を数値に変換する
			string numStr = "";
			// Keeps digits, '.', ',' and '-', skips spaces, and stops at the first other
			// character, so the trailing " °" unit ends the scan: "23 °" gives "23".
			foreach (char c in s)
			{
				// A comma becomes a decimal point, so "1,234" parses as 1.234, not as 1234.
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

			// An empty or malformed string, such as "" or "5-3", makes this return false, and the
			// caller then restores prm.celsius.
			return float.TryParse(numStr, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval);
		}

		//----------------------------------------------------------------------------
		// 設定値表示
		//----------------------------------------------------------------------------
		void fvalue(int c, float fval)
		{
			// Math.Round rounds halves to the even neighbour: 22.5 gives 22 and 23.5 gives 24.
			fval = (float)Math.Round(fval, 0);

			string s = fval.ToString(CultureInfo.InvariantCulture);
			s += " °";

			this.tempctrl.Text = s;
			// prm is updated on every edit, not only on Apply, so GetParameter returns the last
			// shown value whatever the dialog result.
			prm.celsius = fval;
		}

		//----------------------------------------------------------------------------
		// テンプの値のUpDownコントロール
		//----------------------------------------------------------------------------
		private void temp_ValueDown(object sender, RoutedEventArgs e)
		{
			float fval;
			string s = this.tempctrl.Text;
			if (GetFloatFromString(ref s, out fval))
			{
				// 値を減らして書き戻す
				fval = fval - 1;
				// Clamping comes after the step, so -60 stepped down becomes -61 and is put back
				// to -60.
				if (fval < -60.0f)
				{
					fval = -60.0f;
				}
				else if (fval > 100.0f)
				{
					fval = 100.0f;
				}
				fvalue(0, fval);
			}
			else
			{
				// Text that cannot be parsed is replaced by the last good value.
				fvalue(0, prm.celsius);
			}
		}
		private void temp_ValueUp(object sender, RoutedEventArgs e)
		{
			float fval;
			string s = this.tempctrl.Text;
			if (GetFloatFromString(ref s, out fval))
			{
				// 値を増やして書き戻す
				fval = fval + 1;
				if (fval < -60.0f)
				{
					fval = -60.0f;
				}
				else if (fval > 100.0f)
				{
					fval = 100.0f;
				}
				fvalue(0, fval);
			}
			else
			{
				fvalue(0, prm.celsius);
			}
		}
		/// <summary>
		/// Handles a typed value: it is clamped and rounded without a step, so "150" becomes "100
		/// °".
		/// </summary>
		private void temp_ValueChanged(object sender, RoutedEventArgs e)
		{
			float fval;
			string s = this.tempctrl.Text;
			if (GetFloatFromString(ref s, out fval))
			{
				// 値の修正（エディットボックス内の値修正）
				if (fval < -60.0f)
				{
					fval = -60.0f;
				}
				else if (fval > 100.0f)
				{
					fval = 100.0f;
				}
				fvalue(0, fval);
			}
			else
			{
				fvalue(0, prm.celsius);
			}
		}



		public GPOPRM_TEMP GetParameter()
		{
			return prm;
		}

		public void SetParameter(ref GPOPRM_TEMP p)
		{
			this.prm = p;

			// Shows the incoming value at once; it is also rounded and written back to
			// prm.celsius.
			fvalue(0, prm.celsius);
		}

		private void apply_Click(object sender, RoutedEventArgs e)
		{
			this.DialogResult = true;
			this.Close();
		}

	}
}
