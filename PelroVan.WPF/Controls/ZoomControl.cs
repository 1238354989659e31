using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Shows its content scaled and moved by Zoom and Pan, the scale kept between ZoomMin and
    /// ZoomMax. Content that is no UIElement is shown as it is.
    /// </summary>
    public class ZoomControl : ContentControl
    {
        private readonly MatrixTransform _Transform = new();

        public ZoomControl()
        {
            ClipToBounds = true;
        }

        public double ZoomMin { get; set; } = 0.25;

        public double ZoomMax { get; set; } = 10;

        /// <summary>
        /// Kept for the hosts that set it; the control moves only on Zoom and Pan calls, so it has
        /// no inertia of its own.
        /// </summary>
        public bool UseInertia { get; set; }

        /// <summary>
        /// The current scale of the content, 1 when unzoomed.
        /// </summary>
        public double CurrentZoom => _Transform.Matrix.M11;

        protected override void OnContentChanged(object oldContent, object newContent)
        {
            base.OnContentChanged(oldContent, newContent);

            if (oldContent is UIElement oldElement) oldElement.RenderTransform = Transform.Identity;
            if (newContent is UIElement newElement) newElement.RenderTransform = _Transform;
        }

        /// <summary>
        /// Scales by the larger factor of the vector around center, a point in this control.
        /// </summary>
        public void Zoom(Point center, Vector scale)
        {
            double factor = Math.Max(scale.X, scale.Y);
            double current = CurrentZoom;
            double target = Math.Min(Math.Max(current * factor, ZoomMin), ZoomMax);
            if (current <= 0 || target == current) return;

            Matrix matrix = _Transform.Matrix;
            matrix.ScaleAt(target / current, target / current, center.X, center.Y);
            _Transform.Matrix = matrix;
        }

        public void Pan(Vector translation)
        {
            Matrix matrix = _Transform.Matrix;
            matrix.Translate(translation.X, translation.Y);
            _Transform.Matrix = matrix;
        }
    }
}
