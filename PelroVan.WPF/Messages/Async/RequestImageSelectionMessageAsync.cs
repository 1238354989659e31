/*
 * Asks a recipient to choose between a cached image and a package image; the reply is a
 * RequestImageSelectionResult built only through its static members, so each result sets exactly
 * one outcome flag.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;

namespace PelroVan.WPF.Messages.Async;

public class RequestImageSelectionMessageAsync : AsyncRequestMessage<RequestImageSelectionResult>
{
    public clsBilder CachedImage { get; }
    public clsBilder PackageImage { get; }

    public RequestImageSelectionMessageAsync(clsBilder cachedImage, clsBilder packageImage)
    {
        CachedImage = cachedImage;
        PackageImage = packageImage;
    }
}

public class RequestImageSelectionResult
{
    public bool ImageWasSelected { get; private set; } = false;
    public clsBilder? SelectedImage { get; private set; } = null;
    public bool AddImageSeparately { get; private set; } = false;
    public bool Cancelled { get; private set; } = false;

    private RequestImageSelectionResult() { }

    /// <summary>
    /// Cancel and AddAsSeparateImage build a new instance on every access and leave SelectedImage
    /// null.
    /// </summary>
    public static RequestImageSelectionResult Cancel => new()
    {
        Cancelled = true
    };

    public static RequestImageSelectionResult AddAsSeparateImage => new()
    {
        AddImageSeparately = true
    };

    /// <summary>
    /// The only outcome that fills SelectedImage, with the image passed in.
    /// </summary>
    public static RequestImageSelectionResult SelectImage(clsBilder selectedImage) => new()
    {
        ImageWasSelected = true,
        SelectedImage = selectedImage
    };
}
