/*
 * Asks a recipient to decide between a cached clsBilder and a package clsBilder. The reply has
 * exactly three outcomes, each built by its own factory: cancel, add the image separately, or
 * select one image. Unlike most sibling requests, this one does not implement IMessage.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;

namespace SiMon_Common.Messages.Async
{
	public class RequestImageSelectionMessageAsync : AsyncRequestMessage<RequestImageSelectionResult>
	{
		public clsBilder CachedImage { get; }
		public clsBilder PackageImage { get; }

		public RequestImageSelectionMessageAsync(clsBilder cachedImage, clsBilder packageImage) : base()
		{
			CachedImage = cachedImage;
			PackageImage = packageImage;
		}
	}

	public class RequestImageSelectionResult
	{
		/// <summary>
		/// The private constructor restricts creation to the factories, so at most one outcome flag
		/// is set.
		/// </summary>
		private RequestImageSelectionResult() { }

		public bool ImageWasSelected { get; private set; }
		public clsBilder? SelectedImage { get; private set; }
		public bool AddImageSeparately { get; private set; }
		public bool Cancelled { get; private set; }

		/// <summary>
		/// Cancel and AddAsSeparateImage build a new instance on each access; SelectedImage stays
		/// null in both.
		/// </summary>
		public static RequestImageSelectionResult Cancel => new() { Cancelled = true };
		public static RequestImageSelectionResult AddAsSeparateImage => new() { AddImageSeparately = true };
		public static RequestImageSelectionResult SelectImage(clsBilder selectedImage) => new() { ImageWasSelected = true, SelectedImage = selectedImage };
	}
}
