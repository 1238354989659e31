// Stand-in for the ColorPicker package's SquarePicker: a saturation/brightness square beside a hue bar; a click or
// drag on either sets SelectedColor, and a SelectedColor set from outside moves the marker.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;

namespace ColorPicker
{
    public class SquarePicker : UserControl
    {
        public static readonly DependencyProperty SelectedColorProperty = DependencyProperty.Register(
            nameof(SelectedColor), typeof(Color), typeof(SquarePicker),
            new FrameworkPropertyMetadata(Colors.Black, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSelectedColorChanged));

        private readonly Grid _Square = new() { Width = 180, Height = 180, Background = Brushes.Transparent, ClipToBounds = true };
        private readonly Rectangle _HueBar = new() { Width = 20, Height = 180, Margin = new Thickness(8, 0, 0, 0) };
        private readonly Ellipse _Marker = new() { Width = 10, Height = 10, Stroke = Brushes.White, StrokeThickness = 2, HorizontalAlignment = HorizontalAlignment.Left, VerticalAlignment = VerticalAlignment.Top, IsHitTestVisible = false };
        private double _Hue;
        private double _Saturation;
        private double _Brightness;
        private bool _Picking;

        public SquarePicker()
        {
            var hueStops = new GradientStopCollection();
            for (var i = 0; i <= 6; i++) hueStops.Add(new GradientStop(FromHsv(i * 60 % 360, 1, 1), i / 6d));
            _HueBar.Fill = new LinearGradientBrush(hueStops, new Point(0, 0), new Point(0, 1));

            _Square.Children.Add(new Rectangle { Fill = new LinearGradientBrush(Colors.White, Color.FromArgb(0, 255, 255, 255), 0) });
            _Square.Children.Add(new Rectangle { Fill = new LinearGradientBrush(Color.FromArgb(0, 0, 0, 0), Colors.Black, 90) });
            _Square.Children.Add(_Marker);

            _Square.MouseLeftButtonDown += (_, e) => StartPick(_Square, e);
            _Square.MouseMove += (_, e) => { if (_Picking) PickInSquare(e.GetPosition(_Square)); };
            _HueBar.MouseLeftButtonDown += (_, e) => StartPick(_HueBar, e);
            _HueBar.MouseMove += (_, e) => { if (_Picking) PickHue(e.GetPosition(_HueBar)); };
            MouseLeftButtonUp += (_, _) => { _Picking = false; Mouse.Capture(null); };

            var panel = new StackPanel { Orientation = Orientation.Horizontal };
            panel.Children.Add(_Square);
            panel.Children.Add(_HueBar);
            Content = panel;
            ShowColor(SelectedColor);
        }

        public Color SelectedColor
        {
            get => (Color)GetValue(SelectedColorProperty);
            set => SetValue(SelectedColorProperty, value);
        }

        private void StartPick(IInputElement element, MouseButtonEventArgs e)
        {
            _Picking = true;
            element.CaptureMouse();
            if (element == _Square) PickInSquare(e.GetPosition(_Square));
            else PickHue(e.GetPosition(_HueBar));
        }

        private void PickInSquare(Point position)
        {
            _Saturation = Math.Clamp(position.X / _Square.Width, 0, 1);
            _Brightness = 1 - Math.Clamp(position.Y / _Square.Height, 0, 1);
            Apply();
        }

        private void PickHue(Point position)
        {
            _Hue = Math.Clamp(position.Y / _HueBar.Height, 0, 1) * 360 % 360;
            Apply();
        }

        /// <summary>Sets SelectedColor from hue, saturation and brightness, keeping its alpha.</summary>
        private void Apply()
        {
            var color = FromHsv(_Hue, _Saturation, _Brightness);
            color.A = SelectedColor.A;
            SelectedColor = color;
            ShowMarker();
        }

        private void ShowColor(Color color)
        {
            double r = color.R / 255d, g = color.G / 255d, b = color.B / 255d;
            var max = Math.Max(r, Math.Max(g, b));
            var delta = max - Math.Min(r, Math.Min(g, b));
            if (delta > 0)
            {
                var hue = max == r ? (g - b) / delta % 6 : max == g ? (b - r) / delta + 2 : (r - g) / delta + 4;
                _Hue = (hue * 60 + 360) % 360;
            }
            _Saturation = max == 0 ? 0 : delta / max;
            _Brightness = max;
            ShowMarker();
        }

        private void ShowMarker()
        {
            _Square.Background = new SolidColorBrush(FromHsv(_Hue, 1, 1));
            _Marker.Margin = new Thickness(_Saturation * _Square.Width - 5, (1 - _Brightness) * _Square.Height - 5, 0, 0);
        }

        private static Color FromHsv(double hue, double saturation, double brightness)
        {
            var chroma = brightness * saturation;
            var x = chroma * (1 - Math.Abs(hue / 60 % 2 - 1));
            var m = brightness - chroma;
            var (r, g, b) = (int)(hue / 60) switch
            {
                0 => (chroma, x, 0d),
                1 => (x, chroma, 0d),
                2 => (0d, chroma, x),
                3 => (0d, x, chroma),
                4 => (x, 0d, chroma),
                _ => (chroma, 0d, x),
            };
            return Color.FromRgb((byte)Math.Round((r + m) * 255), (byte)Math.Round((g + m) * 255), (byte)Math.Round((b + m) * 255));
        }

        private static void OnSelectedColorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var picker = (SquarePicker)d;
            var color = (Color)e.NewValue;
            if (color != FromHsv(picker._Hue, picker._Saturation, picker._Brightness)) picker.ShowColor(color);
        }
    }
}
