/*
 * A user control carrying two separate command pairs, Command with CommandParameter and
 * ToggleCommand with ToggleCommandParameter, plus a ButtonText string, all as dependency
 * properties for binding from XAML. Each property has a static registration with a default and a
 * change callback, and a CLR wrapper over GetValue and SetValue. The class has no constructor, so
 * its visuals come from the template or content it is given. OnApplyTemplate defers to the base.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Not partial, so it has no generated InitializeComponent. SubMenuIconToggleButton derives
    /// from it and inherits every property below.
    /// </summary>
    public class SubMenuToggleButton : UserControl
    {
        #region Dependency Properties
        public static readonly DependencyProperty ButtonTextProperty = DependencyProperty.Register("ButtonText", typeof(string),
            typeof(SubMenuToggleButton), new PropertyMetadata("", new PropertyChangedCallback(ButtonTextPropertyChanged)));
        /// <summary>
        /// Command and ToggleCommand both default to null, so reading either before it is bound
        /// returns null and callers must check before invoking.
        /// </summary>
        public static readonly DependencyProperty CommandProperty = DependencyProperty.Register("Command", typeof(ICommand),
            typeof(SubMenuToggleButton), new PropertyMetadata(null, new PropertyChangedCallback(CommandPropertyChanged)));
        /// <summary>
        /// Both parameters are typed object, so any value can be passed to the matching command;
        /// the default is null.
        /// </summary>
        public static readonly DependencyProperty CommandParameterProperty = DependencyProperty.Register("CommandParameter", typeof(object),
            typeof(SubMenuToggleButton), new PropertyMetadata(null, new PropertyChangedCallback(CommandParameterPropertyChanged)));
        /// <summary>
        /// ToggleCommand is registered separately from Command, so each can be bound to a different
        /// handler with its own parameter.
        /// </summary>
        public static readonly DependencyProperty ToggleCommandProperty = DependencyProperty.Register("ToggleCommand", typeof(ICommand),
            typeof(SubMenuToggleButton), new PropertyMetadata(null, new PropertyChangedCallback(ToggleCommandPropertyChanged)));
        public static readonly DependencyProperty ToggleCommandParameterProperty = DependencyProperty.Register("ToggleCommandParameter", typeof(object),
            typeof(SubMenuToggleButton), new PropertyMetadata(null, new PropertyChangedCallback(ToggleCommandParameterPropertyChanged)));
        #endregion Dependency Properties

        #region Callbacks for DependencyProperties
        public string ButtonText
        {
            get { return (string)GetValue(ButtonTextProperty); }
            set { SetValue(ButtonTextProperty, value); }
        }
        private static void ButtonTextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
        }

        public ICommand Command
        {
            get { return (ICommand)GetValue(CommandProperty); }
            set { SetValue(CommandProperty, value); }
        }
        private static void CommandPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((d is SubMenuToggleButton subMenu) && (e.NewValue is ICommand command))
            {
            }
        }

        public object CommandParameter
        {
            // No cast is needed because the property is registered as object.
            get { return GetValue(CommandParameterProperty); }
            set { SetValue(CommandParameterProperty, value); }
        }
        private static void CommandParameterPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Clearing the parameter to null fails this test, so that change does not enter the
            // branch.
            if ((d is SubMenuToggleButton subMenu) && (e.NewValue is not null))
            {
            }
        }

        public ICommand ToggleCommand
        {
            get { return (ICommand)GetValue(ToggleCommandProperty); }
            set { SetValue(ToggleCommandProperty, value); }
        }
        private static void ToggleCommandPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((d is SubMenuToggleButton subMenu) && (e.NewValue is ICommand toggleCommand))
            {
            }
        }

        public object ToggleCommandParameter
        {
            get { return GetValue(ToggleCommandParameterProperty); }
            set { SetValue(ToggleCommandParameterProperty, value); }
        }
        private static void ToggleCommandParameterPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((d is SubMenuToggleButton subMenu) && (e.NewValue is not null))
            {
            }
        }
        #endregion Callbacks for DependencyProperties
        public override void OnApplyTemplate()
        {
            // Runs the base template application; code that looks up named template parts would
            // have to follow this call.
            base.OnApplyTemplate();
        }
    }
}
