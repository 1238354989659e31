// Stand-in for MahApps.Metro's Flyout and FlyoutsControl: a headered panel that is shown while IsOpen is true,
// docked at the side that Position names inside its FlyoutsControl.
using System.Windows;
using System.Windows.Controls;

namespace MahApps.Metro.Controls
{
    public enum Position
    {
        Left,
        Right,
        Top,
        Bottom,
    }

    public class Flyout : HeaderedContentControl
    {
        public static readonly DependencyProperty IsOpenProperty = DependencyProperty.Register(
            nameof(IsOpen), typeof(bool), typeof(Flyout),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnIsOpenChanged));

        public static readonly DependencyProperty PositionProperty = DependencyProperty.Register(
            nameof(Position), typeof(Position), typeof(Flyout), new PropertyMetadata(Position.Left, OnPositionChanged));

        public static readonly RoutedEvent IsOpenChangedEvent = EventManager.RegisterRoutedEvent(
            nameof(IsOpenChanged), RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(Flyout));

        public static readonly RoutedEvent OpeningFinishedEvent = EventManager.RegisterRoutedEvent(
            nameof(OpeningFinished), RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(Flyout));

        static Flyout()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(Flyout), new FrameworkPropertyMetadata(typeof(Flyout)));
        }

        public Flyout()
        {
            Visibility = Visibility.Collapsed;
            ApplyPosition();
        }

        public bool IsOpen
        {
            get => (bool)GetValue(IsOpenProperty);
            set => SetValue(IsOpenProperty, value);
        }

        public Position Position
        {
            get => (Position)GetValue(PositionProperty);
            set => SetValue(PositionProperty, value);
        }

        public event RoutedEventHandler IsOpenChanged
        {
            add => AddHandler(IsOpenChangedEvent, value);
            remove => RemoveHandler(IsOpenChangedEvent, value);
        }

        public event RoutedEventHandler OpeningFinished
        {
            add => AddHandler(OpeningFinishedEvent, value);
            remove => RemoveHandler(OpeningFinishedEvent, value);
        }

        private static void OnIsOpenChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var flyout = (Flyout)d;
            var open = (bool)e.NewValue;
            // Shows and hides at once; the MahApps Flyout slides and fades in and out, and raises
            // OpeningFinished only when its opening animation ends, not straight after
            // IsOpenChanged as here.
            flyout.Visibility = open ? Visibility.Visible : Visibility.Collapsed;
            flyout.RaiseEvent(new RoutedEventArgs(IsOpenChangedEvent, flyout));
            if (open) flyout.RaiseEvent(new RoutedEventArgs(OpeningFinishedEvent, flyout));
        }

        private static void OnPositionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) => ((Flyout)d).ApplyPosition();

        private void ApplyPosition()
        {
            var position = Position;
            HorizontalAlignment = position switch
            {
                Position.Left => HorizontalAlignment.Left,
                Position.Right => HorizontalAlignment.Right,
                _ => HorizontalAlignment.Stretch,
            };
            VerticalAlignment = position switch
            {
                Position.Top => VerticalAlignment.Top,
                Position.Bottom => VerticalAlignment.Bottom,
                _ => VerticalAlignment.Stretch,
            };
        }
    }

    /// <summary>Holds the flyouts of a view on top of each other (a Grid as panel).</summary>
    public class FlyoutsControl : ItemsControl
    {
        private static readonly ItemsPanelTemplate _GridPanel = new(new FrameworkElementFactory(typeof(Grid)));

        static FlyoutsControl()
        {
            ItemsPanelProperty.OverrideMetadata(typeof(FlyoutsControl), new FrameworkPropertyMetadata(_GridPanel));
        }

        protected override bool IsItemItsOwnContainerOverride(object item) => item is Flyout;

        protected override DependencyObject GetContainerForItemOverride() => new Flyout();
    }
}
