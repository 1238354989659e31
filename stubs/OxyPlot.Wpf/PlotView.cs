// Stand-in for OxyPlot.Wpf's PlotView: a WPF element that lays out and draws an OxyPlot.Core PlotModel with a
// plain DrawingContext renderer and hands mouse input to the model's controller (pan, zoom, tracker).
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://oxyplot.org/wpf", "OxyPlot.Wpf")]
[assembly: XmlnsPrefix("http://oxyplot.org/wpf", "oxy")]

namespace OxyPlot.Wpf
{
    /// <summary>
    /// Unlike OxyPlot.Wpf's PlotView, this stub has no Controller property and no keyboard or touch
    /// handling, so only the default controller's mouse bindings reach the model.
    /// </summary>
    public class PlotView : Control, IPlotView
    {
        public static readonly DependencyProperty ModelProperty = DependencyProperty.Register(
            nameof(Model), typeof(PlotModel), typeof(PlotView), new PropertyMetadata(null, OnModelChanged));

        private readonly PlotController _DefaultController = new();
        private PlotModel _AttachedModel;
        private OxyRect? _ZoomRectangle;
        private TrackerHitResult _Tracker;

        public PlotView()
        {
            Focusable = true;
            ClipToBounds = true;
            SizeChanged += (_, _) => InvalidateVisual();
        }

        public PlotModel Model
        {
            get => (PlotModel)GetValue(ModelProperty);
            set => SetValue(ModelProperty, value);
        }

        public PlotModel ActualModel => Model;

        Model IView.ActualModel => Model;

        public IController ActualController => _DefaultController;

        public OxyRect ClientArea => new(0, 0, ActualWidth, ActualHeight);

        public void InvalidatePlot(bool updateData = true)
        {
            if (_AttachedModel is IPlotModel model) model.Update(updateData);
            Dispatcher.InvokeAsync(InvalidateVisual);
        }

        public void HideTracker()
        {
            _Tracker = null;
            InvalidateVisual();
        }

        public void ShowTracker(TrackerHitResult trackerHitResult)
        {
            _Tracker = trackerHitResult;
            InvalidateVisual();
        }

        public void HideZoomRectangle()
        {
            _ZoomRectangle = null;
            InvalidateVisual();
        }

        public void ShowZoomRectangle(OxyRect rectangle)
        {
            _ZoomRectangle = rectangle;
            InvalidateVisual();
        }

        public void SetCursorType(CursorType cursorType)
        {
            Cursor = cursorType switch
            {
                CursorType.Pan => Cursors.Hand,
                CursorType.ZoomRectangle or CursorType.ZoomHorizontal or CursorType.ZoomVertical => Cursors.SizeNWSE,
                _ => Cursors.Arrow,
            };
        }

        public void SetClipboardText(string text) => Clipboard.SetText(text);

        /// <summary>
        /// Draws straight into this element's DrawingContext, where OxyPlot.Wpf's PlotView builds
        /// WPF shapes on a canvas.
        /// </summary>
        protected override void OnRender(DrawingContext drawingContext)
        {
            base.OnRender(drawingContext);
            if (ActualWidth <= 0 || ActualHeight <= 0) return;

            if (Background is not null) drawingContext.DrawRectangle(Background, null, new Rect(0, 0, ActualWidth, ActualHeight));
            var model = Model;
            if (model is not null && model.Background.IsVisible())
            {
                drawingContext.DrawRectangle(new SolidColorBrush(model.Background.ToColor()), null, new Rect(0, 0, ActualWidth, ActualHeight));
            }

            var renderContext = new DrawingRenderContext(drawingContext, VisualTreeHelper.GetDpi(this).PixelsPerDip);
            ((IPlotModel)model)?.Render(renderContext, ActualWidth, ActualHeight);
            renderContext.ResetClip();

            if (_ZoomRectangle is { } zoom)
            {
                // The zoom rectangle is a fixed translucent yellow box with a black outline, where
                // OxyPlot.Wpf shows it through a templatable control set by ZoomRectangleTemplate.
                drawingContext.DrawRectangle(new SolidColorBrush(Color.FromArgb(40, 255, 255, 0)), new Pen(Brushes.Black, 1), zoom.ToRect());
            }
            if (_Tracker is not null && !string.IsNullOrEmpty(_Tracker.Text))
            {
                // The tracker is only black text at the hit position, where OxyPlot.Wpf shows it
                // in a tracker control styled by DefaultTrackerTemplate.
                renderContext.DrawText(_Tracker.Position, _Tracker.Text, OxyColors.Black, null, 12, 400, 0, OxyPlot.HorizontalAlignment.Left, OxyPlot.VerticalAlignment.Bottom, null);
            }
        }

        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Handled) return;
            Focus();
            CaptureMouse();
            e.Handled = ActualController.HandleMouseDown(this, new OxyMouseDownEventArgs
            {
                ChangedButton = ToOxyButton(e.ChangedButton),
                ClickCount = e.ClickCount,
                Position = ToScreenPoint(e.GetPosition(this)),
                ModifierKeys = CurrentModifiers(),
            });
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (e.Handled) return;
            e.Handled = ActualController.HandleMouseMove(this, ToOxyArgs(e));
        }

        protected override void OnMouseUp(MouseButtonEventArgs e)
        {
            base.OnMouseUp(e);
            if (e.Handled) return;
            ReleaseMouseCapture();
            e.Handled = ActualController.HandleMouseUp(this, ToOxyArgs(e));
        }

        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);
            ActualController.HandleMouseEnter(this, ToOxyArgs(e));
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            ActualController.HandleMouseLeave(this, ToOxyArgs(e));
        }

        protected override void OnMouseWheel(MouseWheelEventArgs e)
        {
            base.OnMouseWheel(e);
            if (e.Handled) return;
            e.Handled = ActualController.HandleMouseWheel(this, new OxyMouseWheelEventArgs
            {
                Delta = e.Delta,
                Position = ToScreenPoint(e.GetPosition(this)),
                ModifierKeys = CurrentModifiers(),
            });
        }

        private OxyMouseEventArgs ToOxyArgs(MouseEventArgs e) => new()
        {
            Position = ToScreenPoint(e.GetPosition(this)),
            ModifierKeys = CurrentModifiers(),
        };

        private static ScreenPoint ToScreenPoint(Point point) => new(point.X, point.Y);

        private static OxyMouseButton ToOxyButton(MouseButton button) => button switch
        {
            MouseButton.Left => OxyMouseButton.Left,
            MouseButton.Middle => OxyMouseButton.Middle,
            MouseButton.Right => OxyMouseButton.Right,
            MouseButton.XButton1 => OxyMouseButton.XButton1,
            _ => OxyMouseButton.XButton2,
        };

        private static OxyModifierKeys CurrentModifiers()
        {
            var modifiers = OxyModifierKeys.None;
            if ((Keyboard.Modifiers & ModifierKeys.Shift) != 0) modifiers |= OxyModifierKeys.Shift;
            if ((Keyboard.Modifiers & ModifierKeys.Control) != 0) modifiers |= OxyModifierKeys.Control;
            if ((Keyboard.Modifiers & ModifierKeys.Alt) != 0) modifiers |= OxyModifierKeys.Alt;
            return modifiers;
        }

        /// <summary>Attaches the new model to this view (a model can be shown by one view at a time) and draws it.</summary>
        private static void OnModelChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var view = (PlotView)d;
            if (view._AttachedModel is IPlotModel old) old.AttachPlotView(null);
            view._AttachedModel = e.NewValue as PlotModel;
            if (view._AttachedModel is IPlotModel model) model.AttachPlotView(view);
            view.InvalidatePlot();
        }
    }
}
