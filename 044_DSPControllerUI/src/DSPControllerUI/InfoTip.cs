/*
 * Builds a tooltip with a black background whose content is a vertical stack of two white text
 * blocks: a bold 12-point title above a smaller 10-point body line.
 */
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Microsoft.Win32;

namespace DSPControllerUI
{
    class InfoTip : ToolTip
    {
        /// <summary>
        /// The fields are public so callers can replace either text after construction.
        /// </summary>
        public StackPanel sp = new StackPanel();
        public TextBlock tb1 = new TextBlock();
        public TextBlock tb2 = new TextBlock();

        public InfoTip()
        {
            Background = new SolidColorBrush(Colors.Black);

            tb1.Foreground = new SolidColorBrush(Colors.White);
            tb1.FontSize = 12;
            tb1.FontWeight = FontWeights.Bold;
            tb1.Text = "Tooltip";
            sp.Children.Add(tb1);

            tb2.Foreground = new SolidColorBrush(Colors.White);
            tb2.FontSize = 10;
            tb2.Text = "What do want to know ?";
            sp.Children.Add(tb2);

            Content = sp;
        }
    }
}
