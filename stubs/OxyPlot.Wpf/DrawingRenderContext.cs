// Stand-in for OxyPlot.Wpf's rendering: an OxyPlot.Core render context that draws lines, polygons and text
// on a WPF DrawingContext, and the colour and rectangle conversions it needs.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace OxyPlot.Wpf
{
    internal static class ConverterExtensions
    {
        public static Color ToColor(this OxyColor color) => Color.FromArgb(color.A, color.R, color.G, color.B);

        public static Rect ToRect(this OxyRect rect) => new(rect.Left, rect.Top, rect.Width, rect.Height);
    }

    internal class DrawingRenderContext : RenderContextBase
    {
        private readonly DrawingContext _DrawingContext;
        private readonly double _PixelsPerDip;
        private int _PushedClips;

        public DrawingRenderContext(DrawingContext drawingContext, double pixelsPerDip)
        {
            _DrawingContext = drawingContext;
            _PixelsPerDip = pixelsPerDip;
            RendersToScreen = true;
        }

        /// <summary>
        /// The aliased argument is ignored here and in DrawPolygon, so every shape is drawn
        /// anti-aliased; OxyPlot.Wpf draws aliased shapes with the aliased edge mode.
        /// </summary>
        public override void DrawLine(IList<ScreenPoint> points, OxyColor stroke, double thickness, double[] dashArray, LineJoin lineJoin, bool aliased)
        {
            if (points.Count < 2 || !stroke.IsVisible() || thickness <= 0) return;
            _DrawingContext.DrawGeometry(null, CreatePen(stroke, thickness, dashArray, lineJoin), CreateGeometry(points, false));
        }

        public override void DrawPolygon(IList<ScreenPoint> points, OxyColor fill, OxyColor stroke, double thickness, double[] dashArray, LineJoin lineJoin, bool aliased)
        {
            if (points.Count < 2) return;
            var brush = fill.IsVisible() ? new SolidColorBrush(fill.ToColor()) : null;
            var pen = stroke.IsVisible() && thickness > 0 ? CreatePen(stroke, thickness, dashArray, lineJoin) : null;
            if (brush is null && pen is null) return;
            _DrawingContext.DrawGeometry(brush, pen, CreateGeometry(points, true));
        }

        public override void DrawText(ScreenPoint p, string text, OxyColor fill, string fontFamily, double fontSize, double fontWeight, double rotation,
            HorizontalAlignment halign, VerticalAlignment valign, OxySize? maxSize)
        {
            if (string.IsNullOrEmpty(text) || !fill.IsVisible()) return;
            var formatted = CreateText(text, fontFamily, fontSize, fontWeight, new SolidColorBrush(fill.ToColor()));
            if (maxSize is { } max)
            {
                formatted.MaxTextWidth = Math.Max(1, max.Width);
                formatted.MaxTextHeight = Math.Max(1, max.Height);
            }

            var dx = halign switch { HorizontalAlignment.Center => -formatted.Width / 2, HorizontalAlignment.Right => -formatted.Width, _ => 0 };
            var dy = valign switch { VerticalAlignment.Middle => -formatted.Height / 2, VerticalAlignment.Bottom => -formatted.Height, _ => 0 };

            _DrawingContext.PushTransform(new TranslateTransform(p.X, p.Y));
            if (Math.Abs(rotation) > double.Epsilon) _DrawingContext.PushTransform(new RotateTransform(rotation));
            _DrawingContext.DrawText(formatted, new Point(dx, dy));
            if (Math.Abs(rotation) > double.Epsilon) _DrawingContext.Pop();
            _DrawingContext.Pop();
        }

        public override OxySize MeasureText(string text, string fontFamily, double fontSize, double fontWeight)
        {
            if (string.IsNullOrEmpty(text)) return OxySize.Empty;
            var formatted = CreateText(text, fontFamily, fontSize, fontWeight, Brushes.Black);
            return new OxySize(formatted.Width, formatted.Height);
        }

        /// <summary>Replaces the clipping rectangle in force.</summary>
        public override bool SetClip(OxyRect clippingRect)
        {
            ResetClip();
            _DrawingContext.PushClip(new RectangleGeometry(clippingRect.ToRect()));
            _PushedClips++;
            return true;
        }

        public override void ResetClip()
        {
            for (; _PushedClips > 0; _PushedClips--) _DrawingContext.Pop();
        }

        private FormattedText CreateText(string text, string fontFamily, double fontSize, double fontWeight, Brush brush)
        {
            var typeface = new Typeface(new FontFamily(fontFamily ?? "Segoe UI"), FontStyles.Normal, FontWeight.FromOpenTypeWeight((int)Math.Clamp(fontWeight, 1, 999)), FontStretches.Normal);
            return new FormattedText(text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, typeface, fontSize > 0 ? fontSize : 12, brush, _PixelsPerDip);
        }

        private static Pen CreatePen(OxyColor stroke, double thickness, double[] dashArray, LineJoin lineJoin)
        {
            var pen = new Pen(new SolidColorBrush(stroke.ToColor()), thickness)
            {
                LineJoin = lineJoin switch { LineJoin.Round => PenLineJoin.Round, LineJoin.Bevel => PenLineJoin.Bevel, _ => PenLineJoin.Miter },
            };
            if (dashArray is { Length: > 0 }) pen.DashStyle = new DashStyle(dashArray.Select(d => d / thickness), 0);
            return pen;
        }

        private static StreamGeometry CreateGeometry(IList<ScreenPoint> points, bool closed)
        {
            var geometry = new StreamGeometry();
            using (var context = geometry.Open())
            {
                context.BeginFigure(new Point(points[0].X, points[0].Y), closed, closed);
                context.PolyLineTo(points.Skip(1).Select(p => new Point(p.X, p.Y)).ToList(), true, false);
            }
            geometry.Freeze();
            return geometry;
        }
    }
}
