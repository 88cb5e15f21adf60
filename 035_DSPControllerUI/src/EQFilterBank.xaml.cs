/*
 * Wraps ten EQ controls defined in XAML and exposes them through eqcontrols, where indexes 0 to 9
 * hold eq_1 to eq_10.
 */
using System.Windows;
using System.Windows.Controls;

namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for EQFilterBank.xaml
	/// </summary>
	public partial class EQFilterBank : UserControl
	{
		public EQControl[] eqcontrols = new EQControl[10];


		public EQFilterBank()
		{
			// Must run first: the named XAML elements are null until InitializeComponent creates
			// them.
			this.InitializeComponent();

			eqcontrols[0] = eq_1;
			eqcontrols[1] = eq_2;
			eqcontrols[2] = eq_3;
			eqcontrols[3] = eq_4;
			eqcontrols[4] = eq_5;
			eqcontrols[5] = eq_6;
			eqcontrols[6] = eq_7;
			eqcontrols[7] = eq_8;
			eqcontrols[8] = eq_9;
			eqcontrols[9] = eq_10;
		}
	}
}
