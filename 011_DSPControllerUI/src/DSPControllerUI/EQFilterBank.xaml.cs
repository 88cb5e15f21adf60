/*
 * Defines routed event argument types for equalizer changes, and a user control that collects its
 * twelve named equalizer children into two arrays so other code can reach them by index instead of
 * by name.
 */
using System.Windows;
using System.Windows.Controls;
using DSP;

namespace DSPControllerUI
{
    /// <summary>
    /// Like the other argument classes without fields, this one only passes the routed event to the
    /// base class and carries no value of its own.
    /// </summary>
    public class EQFreqEventArgs : RoutedEventArgs
    {
        public EQFreqEventArgs(RoutedEvent e) : base(e)
        {

        }
    }
    public class EQTypeEventArgs : RoutedEventArgs
    {
        public EQTypeEventArgs(RoutedEvent e) : base(e)
        {

        }
    }
    public class EQGainEventArgs : RoutedEventArgs
    {
        public EQGainEventArgs(RoutedEvent e) : base(e)
        {

        }
    }
    public class EQQEventArgs : RoutedEventArgs
    {
        public EQQEventArgs(RoutedEvent e) : base(e)
        {

        }
    }
    public class EQBypassEventArgs : RoutedEventArgs
    {
        public EQBypassEventArgs(RoutedEvent e) : base(e)
        {

        }
    }
    public class EQParameterEventArgs : RoutedEventArgs
    {
        /// <summary>
        /// The constructor does not set this field, so it keeps its default until whoever raises
        /// the event assigns it.
        /// </summary>
        public DSP.EQPARAMETER eq;
        public EQParameterEventArgs(RoutedEvent e) : base(e)
        {

        }
    }

    /// <summary>
    /// Interaction logic for EQFilterBank.xaml
    /// </summary>
    public partial class EQFilterBank : UserControl
    {
        public EQControl[] eqcontrols = new EQControl[10];
        public AsymmetricEQControl[] asymmetriceqcontrols = new AsymmetricEQControl[2];

        public EQFilterBank()
        {
            // Must run first, because it creates eq_1 through eq_12 from the markup that the array
            // fills below read.
            InitializeComponent();
            //add individual equalizer references to array for easier manipulation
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

            // The asymmetric controls get their own array, so index 0 here is eq_11.
            asymmetriceqcontrols[0] = eq_11;
            asymmetriceqcontrols[1] = eq_12;
        }
    }
}
