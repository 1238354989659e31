using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Media.Imaging;

using SiMon_Classes;

namespace PelroVan.WPF.Business;

/// <summary>
/// Helper class to load an image into memory, so that is saved as a bitmap image, so that it is differently
/// from embedding the image into a control via URL or similar, which is stored as the actual file.
/// By being stored as a bitmap image, it can for example be saved in a resource file, so that it is embedded 
/// in the .exe
/// </summary>
public static class ImageMemoryLoader
{
  /// <summary>
  /// Loads an image into memory if it hasn't been loaded already or if a new binary file is to be read,
  /// so that it can be used by converters etc. It's stored in the respective field of it's ViewModel
  /// </summary>
  /// <param name="image">Image to load</param>
  public static void LoadImageIfNecessary(clsBilder image)
  {
    // A failed or skipped load leaves LoadedImage and BinaryUpdate unchanged, so a failed load is
    // tried again on the next call.
    BitmapImage? img = null;
    if (image.LoadedImage == null || image.BinaryUpdate)
    {
      try
      {
        img = LoadImage(image.Binary);
      }
      catch (Exception ex)
      {
        Trace.WriteLine(ex);
      }
    }
    if (img != null)
    {
      image.LoadedImage = img;
      image.BinaryUpdate = false;
      // Empty bytes still produce a non-null blank bitmap from LoadImage, so this is where they
      // end up as "Unknown".
      bool hasContent = image.Binary is { Length: > 0 };
      image.Dimensions = hasContent
        ? $"{img.PixelWidth} x {img.PixelHeight} (width x height)"
        : "Unknown";
    }
  }

  /// <summary>
  /// Loads an image from the provided byte array
  /// </summary>
  /// <param name="imageData">imageData to load</param>
  /// <returns>Empty Image or the loaded image</returns>
  public static BitmapImage LoadImage(byte[] imageData)
  {
    // Null or empty data gives a blank bitmap instead of throwing.
    if (imageData is not { Length: > 0 })
      return new BitmapImage();
    var image = new BitmapImage();
    using (var mem = new MemoryStream(imageData))
    {
      mem.Position = 0;
      image.BeginInit();
      image.CreateOptions = BitmapCreateOptions.PreservePixelFormat;
      // OnLoad decodes the whole stream during EndInit, so the bitmap no longer needs the stream
      // once the using block disposes it.
      image.CacheOption = BitmapCacheOption.OnLoad;
      image.UriSource = null;
      image.StreamSource = mem;
      image.EndInit();
    }
    // A frozen bitmap is read-only and can be used from other threads.
    image.Freeze();
    return image;
  }
}
