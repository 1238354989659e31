/*
 * Keeps a local folder of image files in step with a cache's image list, naming each file
 * "<networkname>_<id><extension>". SynchronizeCachedImages maps every cached image to its expected
 * path and reads the bytes of files already on disk into the image objects. It then asks the
 * websocket sender for the missing images and, if that call returns true, writes each missing
 * image's Binary to disk. Finally it deletes files of the same network name whose ID is no longer
 * in the cache. A blank network name is replaced by a fixed default throughout, so writing,
 * reading and cleanup all agree on the prefix.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using SiMon_Common.Models;
using PelroVan.WPF.Models;
using SiMon_Classes;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Logging;
using System.Windows.Media.Imaging;

namespace PelroVan.WPF.Business;

/// <summary>
/// Helper class for handling storing and locating images on the local file system, for example
/// images that are used as background and so on. Central helping tool for testing whether images already exists locally
/// so that they don't have to be requested from a server / client again, which in turn can save a lot of internet data traffic
/// in the end.
/// </summary>
public static class LocalImageHandler
{
  /// <summary>
  /// The networkname group also accepts underscores, so backtracking splits at the last underscore
  /// before the digits: "My_Net_42.png" gives networkname "My_Net" and id "42". The pattern is
  /// unanchored, so it can match inside a longer file name.
  /// </summary>
  private static readonly Regex _ImageFileNameRegex = new(
          @"(?<networkname>[A-Za-z0-9_]*)_(?<id>[0-9]+)\.[A-Za-z0-9]+");
  /// <summary>
  /// Prefix used for images whose host network name is null or blank, so their files can still be
  /// written, found and cleaned up.
  /// </summary>
  private const string _DefaultNetworkName = "NoNetworkName";

  public static async Task SynchronizeCachedImages(string location, clsCacheBase cache, IWebsocketSender websocketSender, CancellationToken token)
  {
    if (websocketSender is null)
    {
      throw new ArgumentException("websocketSender was null");
    }
    // An empty value here becomes the default prefix later through AssureNetworkName.
    string hostnetworkname = string.IsNullOrWhiteSpace(cache.TDB) ? "" : cache.TDB;
    var cachedImages = cache.CachedImages;

    // This is a lazy query over cachedImages, re-enumerated by each Contains call during cleanup.
    IEnumerable<long> cachedImageIDs = cachedImages.Select(x => x.ID);
    var localImageInformation = CollectLocalImageInformation(location, cachedImages, hostnetworkname);

    var existingImages = localImageInformation.Where(x => x.Value.Exists);
    var existingImageInfoItems = existingImages.Select(x => x.Value).ToList();
    // Existing files are loaded first so that only images without a local file are requested.
    await LoadLocalImageBinaries(existingImageInfoItems);

    var missingImages = localImageInformation.Where(x => !x.Value.Exists);
    var missingImageItems = missingImages.Select(x => x.Key).ToList();
    Trace.WriteLine($"Found {cachedImages.Count} images in total, checking local file cache");
    Trace.WriteLine($"Found {missingImageItems.Count} images that are not yet locally stored");

    TraceHelper.TraceCollection(missingImages.Select(x => x.Key.Orgname + ", expected at path: " + x.Value.ExpectedImagePath), "Requesting: ");

    // The blocking request runs on the thread pool. A false result skips storing, but cleanup
    // below still runs.
    bool result = await Task.Run(() => websocketSender.RequestImageBinariesAndWaitForAnswer(missingImageItems, token));
    if (result)
    {
      foreach (var image in missingImageItems)
      {
        await StoreLocalImageBinaries(location, image, hostnetworkname);
      }
    }

    // Cleanup
    await RemoveLocalImagesForNetworkName(location, cachedImageIDs, hostnetworkname);
  }

  public static string GetDefaultImageStorageLocation()
  {
    return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "prinomex", "simonimages");
  }

  public static Dictionary<clsBilder, LocalImageInformation> CollectLocalImageInformation(
    string location,
    IEnumerable<clsBilder> images, 
    string? hostNetworkName)
  {
    Dictionary<clsBilder, LocalImageInformation> result = [];
    // Null or empty input returns an empty dictionary without creating the folder.
    if (images is null || !images.Any())
      return result;
    // Distinct and the dictionary both use default equality, so Add never meets a duplicate key.
    IEnumerable<clsBilder> distinctImages = images.Distinct();

    if (!Directory.Exists(location))
      Directory.CreateDirectory(location);

    foreach (clsBilder img in distinctImages)
    {
      string expectedFileName = CreateExpectedImagePath(location, img, hostNetworkName);
      bool isFileExisting = File.Exists(expectedFileName);
      bool hasBinaryData = img.Binary is { Length: > 0 };
      LocalImageInformation imgInfo
        = new(img,
        expectedFileName,
        isFileExisting,
        hasBinaryData);
      result.Add(img, imgInfo);
    }
    return result;
  }

  public static string CreateExpectedImagePath(string location, clsBilder image, string? hostNetworkName)
  {
    string networkname = AssureNetworkName(hostNetworkName);

    string imageEnding = Path.GetExtension(image.Orgname);
    // Example: network "Net1", ID 42, Orgname "photo.jpg" gives "Net1_42.jpg". An Orgname without
    // an extension gives "Net1_42", which the cleanup regex does not match because it needs a dot
    // and an extension.
    string expectedFileNameOnly = $"{networkname}_{image.ID}{imageEnding}";
    return Path.Combine(location, expectedFileNameOnly);
  }

  public static async Task LoadLocalImageBinaries(List<LocalImageInformation> existingImages)
  {
    foreach (var item in existingImages)
    {
      clsBilder imageItem = item.ImageItem;
      string filepath = item.ExpectedImagePath;
      await LoadLocalImageBinaries(imageItem, filepath);
    }
  }

  public static async Task LoadLocalImageBinaries(clsBilder image, string filepath)
  {
    // Missing paths return silently, leaving image.Binary unchanged.
    if (string.IsNullOrWhiteSpace(filepath))
      return;
    if (!File.Exists(filepath))
      return;

    byte[] imageBytes = await Task.Run(() => File.ReadAllBytes(filepath));
    BitmapMetadataBlob blobData = new(imageBytes);
    image.Binary = blobData.GetBlobValue();
  }

  public static async Task StoreLocalImageBinaries(string location, clsBilder image, string hostNetworkName)
  {
    string networkname = AssureNetworkName(hostNetworkName);

    byte[] binaries = image.Binary;
    // networkname is already resolved here; passing it again is harmless because AssureNetworkName
    // returns non-blank names unchanged.
    string expectedFileName = CreateExpectedImagePath(location, image, networkname);
    // Only null is rejected. An empty array is still written as an empty file.
    if (binaries == null)
    {
      Trace.WriteLine("Cannot write image bytes for expected image path: " + expectedFileName + ", because image has no bytes");
      return;
    }

    await Task.Run(() => File.WriteAllBytes(expectedFileName, binaries));
  }

  public static async Task RemoveLocalImagesForNetworkName(string location, IEnumerable<long>? imageIDsToKeep, string hostNetworkName)
  {
    string networkname = AssureNetworkName(hostNetworkName);

    // A folder that did not exist has no files to delete, so the method creates it and returns.
    if (!Directory.Exists(location))
    {
      Directory.CreateDirectory(location);
      return;
    }
    // A null keep list means every parsable file of this network name is deleted.
    IEnumerable<long> keepingIDs = imageIDsToKeep ?? [];

    string[] localImages = Directory.GetFiles(location);
    await Task.Run(() =>
    {
      foreach (var imagePath in localImages)
      {
        string fileName = Path.GetFileName(imagePath);
        Match fileMatch = _ImageFileNameRegex.Match(fileName);
        if (!fileMatch.Success)
        {
          Trace.WriteLine("Skipping image " + imagePath + ", because it was not in a correct format");
          continue;
        }
        string idValue = fileMatch.Groups["id"].Value;
        string networknameValue = fileMatch.Groups["networkname"].Value;
        if (!long.TryParse(idValue, out long parsedId))
        {
          continue;
        }
        // The comparison is ordinal and case-sensitive. Files of other network names are left
        // alone.
        if (!string.Equals(networknameValue, networkname))
        {
          continue;
        }
        // Each deletion has its own try, so one locked file does not stop the rest of the loop.
        try
        {
          if (!keepingIDs.Contains(parsedId))
            File.Delete(imagePath);
        }
        catch (Exception ex)
        {
          Trace.WriteLine("Could not delete image: ");
          Trace.WriteLine(ex);
        }
      }
    });
  }

  public static async Task RemoveLocalImageForNetworkName(string location, clsBilder image, string hostNetworkName)
  {
    if (!Directory.Exists(location))
    {
      Directory.CreateDirectory(location);
      return;
    }
    // The name is resolved inside CreateExpectedImagePath, so a blank hostNetworkName targets the
    // default-prefixed file.
    string imagePath = CreateExpectedImagePath(location, image, hostNetworkName);
    if (string.IsNullOrWhiteSpace(imagePath))
      return;
    if (!File.Exists(imagePath))
      return;

    try
    {
      File.Delete(imagePath);
    }
    catch (Exception ex)
    {
      Trace.WriteLine("Could not delete image: ");
      Trace.WriteLine(ex);
    }

    // All the work above is synchronous. Awaiting a completed task only keeps the async signature.
    await Task.CompletedTask;
  }

  public static string AssureNetworkName(string? hostNetworkName)
  {
    return string.IsNullOrWhiteSpace(hostNetworkName) ? _DefaultNetworkName : hostNetworkName;
  }
}
