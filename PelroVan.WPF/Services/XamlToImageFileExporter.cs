/*
 * Renders a WPF element to a bitmap and writes it to a file in the chosen image format.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace PelroVan.WPF.Services;

public static class XamlToImageFileExporter
{
    public static void ExportToPng(Uri? path, FrameworkElement element, Size? size = null)
        => ExportToImageFile(path, element, ExportImageFormat.PNG, size);

    public static void ExportToImageFile(Uri? path, FrameworkElement element, ExportImageFormat format, Size? definedSize = null)
    {
        // A null path returns silently without writing a file.
        if (path is null) return;
        var encoder = GetBitmapEncoderForImageFormat(format)
            ?? throw new InvalidOperationException("No encoder for the provided image format");

        var transform = element.LayoutTransform;
        element.LayoutTransform = null;

        // Get the size of the Visual and its descendants.
        Size size = definedSize ?? new Size(element.GetElementWidth(), element.GetElementHeight());

        // Force the element to run the measure and arrange pass
        element.Measure(size);
        element.Arrange(new Rect(size));

        // Fractional sizes are truncated, so a width of 100.7 gives 100 pixels; at 96 DPI one
        // pixel equals one device-independent unit.
        var rtb = new RenderTargetBitmap((int)size.Width, (int)size.Height, 96d, 96d, PixelFormats.Pbgra32);
        rtb.Render(element);

		using FileStream outStream = new(path.LocalPath, FileMode.Create);
        encoder.Frames.Add(BitmapFrame.Create(rtb));
        encoder.Save(outStream);

        element.LayoutTransform = transform;
    }

    /// <summary>
    /// A NaN Width means the width is automatic, so the measured ActualWidth is used.
    /// </summary>
    public static double GetElementWidth(this FrameworkElement element)
        => !double.IsNaN(element.Width) ? element.Width : element.ActualWidth;

    public static double GetElementHeight(this FrameworkElement element)
        => !double.IsNaN(element.Height) ? element.Height : element.ActualHeight;

    /// <summary>
    /// Formats without a case here return null; ExportToImageFile turns that null into an
    /// InvalidOperationException.
    /// </summary>
    public static BitmapEncoder GetBitmapEncoderForImageFormat(ExportImageFormat format)
    {
        BitmapEncoder? encoder = null;
        switch(format)
        {
            case ExportImageFormat.JPEG:
                encoder = new JpegBitmapEncoder();
                break;
            case ExportImageFormat.PNG:
                encoder = new PngBitmapEncoder();
                break;
            case ExportImageFormat.BMP:
                encoder = new BmpBitmapEncoder();
                break;
            case ExportImageFormat.GIF:
                encoder = new GifBitmapEncoder();
                break;
            case ExportImageFormat.TIF:
                encoder = new TiffBitmapEncoder();
                break;
        }

        return encoder;
    }
}
