/*
 * Builds a spin control out of a ScrollBar whose template hosts an editable TextBox. Up and Down
 * arrow keys are bound at class level to two routed commands, whose handlers raise the bubbling
 * ValueUp and ValueDown events. Pressing Return in the TextBox raises ValueChanged. The control
 * stores no number of its own: listeners on these events read or change Content.Text. The template
 * must contain a Grid named Bg for the TextBox to be placed.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

namespace QuasaRel
{
    public class NumericUpDown : ScrollBar
    {
        /// <summary>
        /// Created with the control and inserted into the template's Bg grid in OnApplyTemplate;
        /// callers read and write the entered text through it.
        /// </summary>
        public TextBox Content = new TextBox();

        // Declare a Routed Command
        static RoutedCommand _increaseCommand;
        /// <summary>
        /// Both commands stay null until the first instance runs its constructor, because
        /// InitializeCommands is called only from there; IncreaseCommand and DecreaseCommand return
        /// null before that.
        /// </summary>
        static RoutedCommand _decreaseCommand;

        // Create a custom routed event by first registering a RoutedEventID
        // This event uses the bubbling routing strategy
        public static RoutedEvent ValueUpEvent = EventManager.RegisterRoutedEvent("ValueUp", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(NumericUpDown));
        public static RoutedEvent ValueDownEvent = EventManager.RegisterRoutedEvent("ValueDown", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(NumericUpDown));
        /// <summary>
        /// Raised only when Return is pressed in the TextBox, after the key is marked handled.
        /// </summary>
        public static RoutedEvent ValueChangedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(NumericUpDown));

        public NumericUpDown()
        {
            InitializeCommands();
        }
        static NumericUpDown()
        {
            // .NET will look up the Generic.xaml for the default style template
            // This will override the Control's default style template
            //
            // if the above style does not has x:Key or you haven't specify the style via
            // TargetType,x:Key and BasedOn, then FrameworkElement.DefaultStyleProperty will
            // overridden the inherited DefaultStyleKey and lookup will fail.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(NumericUpDown), new FrameworkPropertyMetadata(typeof(NumericUpDown)));
        }
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // The direct cast makes the template a precondition: with no element named Bg,
            // FindName returns null and bg.Children throws NullReferenceException, and a Bg that
            // is not a Grid throws InvalidCastException.
            Grid bg = (Grid)Template.FindName("Bg", this as ScrollBar);
            bg.Children.Add(Content);
            // Spanning two rows lets the TextBox cover both rows of the Bg grid instead of only
            // the first.
            Grid.SetRowSpan(Content, 2);
            Content.Padding = new Thickness(0);

            Content.Background = new SolidColorBrush(Color.FromRgb(255, 255, 206));
            // Listening on the preview event lets the Return check run before the TextBox's own
            // key handling.
            Content.PreviewKeyDown += new KeyEventHandler(tb_previewkeydown);
        }
        #region RoutedCommands

        public static RoutedCommand IncreaseCommand
        {
            get { return _increaseCommand; }
        }
        public static RoutedCommand DecreaseCommand
        {
            get { return _decreaseCommand; }
        }
        private static void InitializeCommands()
        {
            // Command Initializing can happen Declaritively (in the xaml file)
            // as well as programmatically.

            _increaseCommand = new RoutedCommand("IncreaseCommand", typeof(NumericUpDown));

            // This is for Command linking
            // provide handlers for existing commands
            CommandManager.RegisterClassCommandBinding(
                typeof(NumericUpDown),
                new CommandBinding(_increaseCommand, new ExecutedRoutedEventHandler(OnIncreaseCommand)));

            // provide key-binding for my commands
            CommandManager.RegisterClassInputBinding(
                typeof(NumericUpDown),
                new InputBinding(_increaseCommand, new KeyGesture(Key.Up)));

            _decreaseCommand = new RoutedCommand("DecreaseCommand", typeof(NumericUpDown));
            CommandManager.RegisterClassCommandBinding(
                typeof(NumericUpDown),
                new CommandBinding(_decreaseCommand, new ExecutedRoutedEventHandler(OnDecreaseCommand)));

            CommandManager.RegisterClassInputBinding(
                typeof(NumericUpDown),
                new InputBinding(_decreaseCommand, new KeyGesture(Key.Down)));
        }
        /// <summary>
        /// Class-level Executed handler; sender is the NumericUpDown on which the command ran, and
        /// the cast guard ignores any other sender.
        /// </summary>
        private static void OnIncreaseCommand(object sender, ExecutedRoutedEventArgs e)
        {
            NumericUpDown control = sender as NumericUpDown;

            if (control != null)
            {
                control.OnIncrease();
            }
        }
        private static void OnDecreaseCommand(object sender, ExecutedRoutedEventArgs e)
        {
            NumericUpDown control = sender as NumericUpDown;

            if (control != null)
            {
                control.OnDecrease();
            }
        }
        /// <summary>
        /// Virtual so a subclass can act on the step itself; the base only raises ValueUp from this
        /// control, so it bubbles up through its ancestors and changes nothing here.
        /// </summary>
        protected virtual void OnIncrease()
        {
            RoutedEventArgs newEventArgs = new RoutedEventArgs(NumericUpDown.ValueUpEvent);
            RaiseEvent(newEventArgs);
        }
        protected virtual void OnDecrease()
        {
            RoutedEventArgs newEventArgs = new RoutedEventArgs(NumericUpDown.ValueDownEvent);
            RaiseEvent(newEventArgs);
        }

        #endregion RoutedCommands

        #region RoutedEvents

        // Provide CLR accessors for the event
        public event RoutedEventHandler ValueUp
        {
            add { AddHandler(ValueUpEvent, value); }
            remove { RemoveHandler(ValueUpEvent, value); }
        }
        public event RoutedEventHandler ValueDown
        {
            add { AddHandler(ValueDownEvent, value); }
            remove { RemoveHandler(ValueDownEvent, value); }
        }
        /// <summary>
        /// Wraps the registered routed event so XAML and code can subscribe with += as with an
        /// ordinary CLR event.
        /// </summary>
        public event RoutedEventHandler ValueChanged
        {
            add { AddHandler(ValueChangedEvent, value); }
            remove { RemoveHandler(ValueChangedEvent, value); }
        }

        #endregion RoutedEvents

        /// <summary>
        /// Return is marked handled before ValueChanged is raised, so the TextBox's own handling of
        /// that key does not run; every other key passes through untouched.
        /// </summary>
        void tb_previewkeydown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                e.Handled = true;
                RoutedEventArgs newEventArgs = new RoutedEventArgs(NumericUpDown.ValueChangedEvent);
                RaiseEvent(newEventArgs);
            }
        }
        void tb_keydown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                e.Handled = true;
                RoutedEventArgs newEventArgs = new RoutedEventArgs(NumericUpDown.ValueChangedEvent);
                RaiseEvent(newEventArgs);
            }
        }
    }
}
