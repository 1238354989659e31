/*
 * Converts the left and top of a Thickness or Margin into a point; right and bottom are dropped.
 */
using SiMon_Common.Models;
using PelroVan.WPF.Models;

using System.Windows;

namespace PelroVan.WPF.Extensions;
public static class ThicknessExtensions
{
    public static Point ToPoint(this Thickness thickness) => new Point(thickness.Left, thickness.Top);
    public static Point2D ToPoint2D(this Margin margin) => new Point2D(margin.Left, margin.Top);
}
