/*
 * Provides a TextBox with spin buttons for numeric input that reports edits as routed events
 * instead of keeping a value. The two RepeatButtons from the template, the Up and Down arrow keys
 * and the mouse wheel all lead to OnIncreaseCommand or OnDecreaseCommand, which raise ValueUp or
 * ValueDown. Return raises ValueChanged and Escape raises ValueCancelled. Commands are created in
 * the static constructor, bound per instance in the constructor, and attached to the buttons in
 * OnApplyTemplate, so the template must provide PART_IncreaseButton and PART_DecreaseButton.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace QuasaRel
{
    ///-------------------------------------------------------------------------------
    /// A control that displays Up/Down control for numeric input
    ///-------------------------------------------------------------------------------
    public class UpDownControl : TextBox
    {
        #region public definitions

        // Commands
        public static RoutedCommand IncreaseCommand;
        /// <summary>
        /// Assigned once in the static constructor, so both exist before any instance constructor
        /// adds its CommandBindings.
        /// </summary>
        public static RoutedCommand DecreaseCommand;

        // RoutedEvents
        public static RoutedEvent ValueUpEvent = EventManager.RegisterRoutedEvent("ValueUp", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(UpDownControl));
        public static RoutedEvent ValueDownEvent = EventManager.RegisterRoutedEvent("ValueDown", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(UpDownControl));
        public static RoutedEvent ValueChangedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(UpDownControl));
        /// <summary>
        /// Raised by the Escape key in the key handlers, after the key is marked handled.
        /// </summary>
        public static RoutedEvent ValueCancelledEvent = EventManager.RegisterRoutedEvent("ValueCancelled", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(UpDownControl));
        #endregion


        #region constructor and initialization 
        public UpDownControl()
        {
            /****************************
             *  Initialize adn register Press-Key
             ****************************/
            UpDownControl.InitializeCommands();
            // Instance bindings connect the shared commands to this control; a template
            // RepeatButton executing its command bubbles it up to this control, where these
            // bindings run the handlers with this control as sender.
            CommandBindings.Add(new CommandBinding(UpDownControl.IncreaseCommand, OnIncreaseCommand));
            CommandBindings.Add(new CommandBinding(UpDownControl.DecreaseCommand, OnDecreaseCommand));
        }

        static UpDownControl()
        {
            UpDownControl.IncreaseCommand = new RoutedCommand("IncreaseCommand", typeof(UpDownControl));
            UpDownControl.DecreaseCommand = new RoutedCommand("DecreaseCommand", typeof(UpDownControl));

            // .NET will look up the Generic.xaml for the default style template
            // This will override the Control's default style template
            //
            // if the above style does not has x:Key or you haven't specify the style via
            // TargetType,x:Key and BasedOn, then FrameworkElement.DefaultStyleProperty will
            // overridden the inherited DefaultStyleKey and lookup will fail.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(UpDownControl), new FrameworkPropertyMetadata((typeof(UpDownControl))));
            // Registered on UpDownControl, so each UpDownControl selects all its text when it
            // gets mouse capture.
            EventManager.RegisterClassHandler(typeof(UpDownControl), UIElement.GotMouseCaptureEvent, new RoutedEventHandler(TextBox_GotFocus));
        }
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // Hooked in OnApplyTemplate; any earlier subscription is removed first so a
            // template that is applied again does not make events fire twice.
            this.PreviewKeyDown -= new KeyEventHandler(tb_previewkeydown);
            this.PreviewMouseWheel -= new MouseWheelEventHandler(MouseWheelHandler);
            this.PreviewKeyDown += new KeyEventHandler(tb_previewkeydown);
            this.PreviewMouseWheel += new MouseWheelEventHandler(MouseWheelHandler);
            // The as casts yield null for a missing or wrongly typed part, and the next line then
            // throws NullReferenceException, so both named RepeatButtons are required in the
            // template.
            RepeatButton increaseButton = Template.FindName("PART_IncreaseButton", this) as RepeatButton;
            increaseButton.Command = UpDownControl.IncreaseCommand;
            RepeatButton decreaseButton = Template.FindName("PART_DecreaseButton", this) as RepeatButton;
            decreaseButton.Command = UpDownControl.DecreaseCommand;
            // Set as a local value after the template is applied, so it takes precedence over any
            // alignment the style supplies.
            HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;

        }
        /// <summary>
        /// Runs for every UpDownControl on GotMouseCapture rather than on focus, so a click that
        /// captures the mouse selects the whole text; the cast holds because the handler is
        /// registered only for UpDownControl.
        /// </summary>
        private static void TextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            (sender as TextBox).SelectAll();
        }
        #endregion

        #region RoutedCommands

        private static void InitializeCommands()
        {
        }


        /// <summary>
        /// Called by the command binding and also directly from the key and wheel handlers with
        /// null event args; the args are never read, and sender is this control in each of these
        /// paths.
        /// </summary>
        private static void OnIncreaseCommand(object sender, ExecutedRoutedEventArgs e)
        {
            UpDownControl control = sender as UpDownControl;

            if (control != null)
            {
                control.OnIncrease();
            }
        }
        private static void OnDecreaseCommand(object sender, ExecutedRoutedEventArgs e)
        {
            UpDownControl control = sender as UpDownControl;

            if (control != null)
            {
                control.OnDecrease();
            }
        }
        /// <summary>
        /// Virtual hook; the base raises the bubbling ValueUp from this control and does not change
        /// its text.
        /// </summary>
        protected virtual void OnIncrease()
        {
            RoutedEventArgs newEventArgs = new RoutedEventArgs(UpDownControl.ValueUpEvent);
            RaiseEvent(newEventArgs);
        }
        protected virtual void OnDecrease()
        {
            RoutedEventArgs newEventArgs = new RoutedEventArgs(UpDownControl.ValueDownEvent);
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
        public event RoutedEventHandler ValueChanged
        {
            add { AddHandler(ValueChangedEvent, value); }
            remove { RemoveHandler(ValueChangedEvent, value); }
        }
        public event RoutedEventHandler ValueCancelled
        {
            add { AddHandler(ValueCancelledEvent, value); }
            remove { RemoveHandler(ValueCancelledEvent, value); }
        }
        #endregion RoutedEvents


        /// <summary>
        /// Return and Escape are marked handled so the TextBox does not act on them. Up and Down
        /// are left unhandled and call the command handlers directly, giving the same step as the
        /// RepeatButtons.
        /// </summary>
        void tb_previewkeydown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                e.Handled = true;
                RoutedEventArgs newEventArgs = new RoutedEventArgs(UpDownControl.ValueChangedEvent);
                RaiseEvent(newEventArgs);
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                RoutedEventArgs newEventArgs = new RoutedEventArgs(UpDownControl.ValueCancelledEvent);
                RaiseEvent(newEventArgs);
            }
            else if (e.Key == Key.Up)
            {
                // sender is this control, because OnApplyTemplate attaches this handler to its own
                // PreviewKeyDown.
                UpDownControl.OnIncreaseCommand(sender, null);
            }
            else if (e.Key == Key.Down)
            {
                UpDownControl.OnDecreaseCommand(sender, null);
            }
        }

        void tb_keydown(object sender, KeyEventArgs e)
        {
             if (e.Key == Key.Return)
            {
                e.Handled = true;
                RoutedEventArgs newEventArgs = new RoutedEventArgs(UpDownControl.ValueChangedEvent);
                RaiseEvent(newEventArgs);
            }
             else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                RoutedEventArgs newEventArgs = new RoutedEventArgs(UpDownControl.ValueCancelledEvent);
                RaiseEvent(newEventArgs);
            }
            
        }

        /// <summary>
        /// Each wheel event moves one step whatever the size of Delta: a Delta of 120 or 240 gives
        /// one ValueUp, any negative Delta one ValueDown, and zero raises nothing. The event is not
        /// marked handled.
        /// </summary>
        void MouseWheelHandler(object sender, MouseWheelEventArgs e)
        {
            if (e.Delta > 0)
            {
                UpDownControl.OnIncreaseCommand(sender, null);
            }
            if (e.Delta < 0)
            {
                UpDownControl.OnDecreaseCommand(sender, null);
            }
        }
    }
}
