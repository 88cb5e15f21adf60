/*
 * Builds a black tooltip whose content is a vertical stack of two white text blocks, a bold
 * size-12 title and a size-10 detail line, each holding placeholder text that can be replaced
 * through the public tb1 and tb2 fields.
 */
using System.Windows.Controls;
using System.Windows.Media;

namespace DSPControllerUI
{
    class InfoTip : ToolTip
    {
        public StackPanel sp = new StackPanel();
        public TextBlock tb1 = new TextBlock();
        public TextBlock tb2 = new TextBlock();

        public InfoTip()
            : base()
        {
            this.Background = new SolidColorBrush(Colors.Black);

            tb1.Foreground = new SolidColorBrush(Colors.White);
            tb1.FontSize = 12;
            tb1.FontWeight = System.Windows.FontWeights.Bold;
            tb1.Text = "Tooltip";
            sp.Children.Add(tb1);

            tb2.Foreground = new SolidColorBrush(Colors.White);
            tb2.FontSize = 10;
            tb2.Text = "What do want to know ?";
            sp.Children.Add(tb2);

            this.Content = sp; 
        }
    }
}
