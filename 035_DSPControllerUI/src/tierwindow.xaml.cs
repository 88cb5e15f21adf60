/*
 * Window that reports the machine's graphics rendering tier through ITierInfo.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for TierWindow.xaml
    /// </summary>
    public partial class TierWindow : Window, ITierInfo
    {
        public TierWindow()
        {
            InitializeComponent();

            VisualBrush br = new VisualBrush();
            br.AutoLayoutContent = true;
            br.Visual = this;
        }

        public Int32 Value()
        {
            // Tier keeps its level in the high word, so shifting right by 16 yields 0, 1 or 2.
            return (System.Windows.Media.RenderCapability.Tier >> 16);
        }
    }
}
