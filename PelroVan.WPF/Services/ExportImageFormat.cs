namespace PelroVan.WPF.Services
{
    /// <summary>
    /// The image file formats XamlToImageFileExporter can write.
    /// </summary>
    public enum ExportImageFormat
    {
        PNG,
        JPEG,
        BMP,
        GIF,
        TIF
    }
}
