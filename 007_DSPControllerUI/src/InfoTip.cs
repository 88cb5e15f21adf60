/*
 * A WPF tooltip with a black background that stacks a bold 12-point heading above a 10-point
 * detail line, both white.
 */
using System.Windows.Controls;
using System.Windows.Media;

namespace DSPControllerUI
{
    class InfoTip : ToolTip
    {
        /// <summary>
        /// The panel and both text blocks are public, so callers can replace the default texts
        /// after construction.
        /// </summary>
        public StackPanel sp = new StackPanel();
        public TextBlock tb1 = new TextBlock();
        public TextBlock tb2 = new TextBlock();
        public InfoTip()
        {
            this.Background = new SolidColorBrush(Colors.Black);

            // The heading uses the same white Foreground as the detail line.
            tb1.Foreground = new SolidColorBrush(Colors.White);
            tb1.FontSize = 12;
            tb1.FontWeight = System.Windows.FontWeights.Bold;
            tb1.Text = "Tooltip";
            // Children stack in the order they are added, so the heading sits above the detail
            // line.
            sp.Children.Add(tb1);

            tb2.Foreground = new SolidColorBrush(Colors.White);
            tb2.FontSize = 10;
            tb2.Text = "What do want to know ?";
            sp.Children.Add(tb2);

        // Using the panel as Content shows both text lines inside the tooltip.
        Content = sp;
        }
    }
}
