using SiMon_Classes;

namespace PelroVan.WPF.Models;

/// <summary>
/// Where an image of the cache is expected on disk, whether the file is there and whether the
/// image already holds its bytes.
/// </summary>
public record LocalImageInformation(clsBilder ImageItem, string ExpectedImagePath, bool Exists, bool HasBinaryData);
