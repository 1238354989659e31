/*
 * A view model for a dialog that shows a cached image and a package image side by side and lets
 * the user pick one. CachedImage and PackageImage must be set before LoadImageData runs.
 * LoadImageData fills in each image's name and size text, then decodes both byte arrays into
 * bitmaps at the same time. The selection commands report the user's choice through InputAccepted,
 * and cancelling raises InputCancelled.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using PelroVan.WPF.Interfaces;
using SiMon_Common.Interfaces;
using SiMon_Common.Messages.Async;
using System;
using System.IO;
using System.Threading.Tasks;
using System.Windows.Media.Imaging;

namespace PelroVan.WPF.ViewModels
{
    public partial class SelectImageViewModel : ObservableObject, IDialogViewModel<RequestImageSelectionResult>
    {
        public event EventHandler<RequestImageSelectionResult>? InputAccepted;
        public event EventHandler? InputCancelled;

        [RelayCommand]
        private async Task LoadImageData()
        {
            // Both images are read into locals once, so names, sizes and bitmaps all come from the
            // same pair even if the properties change during the await.
            var cachedImage = CachedImage;
            var packageImage = PackageImage;

            // A missing image shows "Unknown" as its name, a "0 KB" size and no bitmap.
            CachedImageName = cachedImage?.Orgname ?? "Unknown";
            PackageImageName = packageImage?.Orgname ?? "Unknown";

            var cachedImageBinaries = cachedImage?.Binary;
            var packageImageBinaries = packageImage?.Binary;

            CachedImageFileSize = GetFileSizeFromBytes(cachedImageBinaries);
            PackageImageFileSize = GetFileSizeFromBytes(packageImageBinaries);

            // Start both operations in parallel
            var cachedImageLoadTask = Task.Run(() => CachedImageBitmap = LoadImage(cachedImageBinaries));
            // Each task assigns its bitmap property from a thread-pool thread. LoadImage freezes
            // the bitmap so the UI thread can use it after it was built elsewhere.
            var packageImageLoadTask = Task.Run(() => PackageImageBitmap = LoadImage(packageImageBinaries));

            // Wait for both to complete
            await Task.WhenAll(cachedImageLoadTask, packageImageLoadTask);
        }

        private static string GetFileSizeFromBytes(byte[]? bytes)
        {
            if (bytes == null)
                return "0 KB";

            // The size is truncated to two decimals, not rounded. For example, 1536 bytes gives
            // 1536/1024 = 1.5, times 100 is 150, cast to int is 150, and divided by 100.0 is "1.5
            // KB".
            var fileSize = (int)(bytes.Length / Math.Pow(2, 10) * 100) / 100.0;
            return $"{fileSize} KB";
        }

        private static BitmapImage? LoadImage(byte[]? imageData)
        {
            // An empty array is treated the same as null and yields no bitmap.
            if (imageData == null || imageData.Length == 0)
                return null;

            try
            {
                var image = new BitmapImage();

                using (var mem = new MemoryStream(imageData))
                {
                    mem.Position = 0;
                    image.BeginInit();
                    image.CreateOptions = BitmapCreateOptions.PreservePixelFormat;
                    // OnLoad reads the whole stream during EndInit, so the using block can dispose
                    // the MemoryStream once the bitmap is returned.
                    image.CacheOption = BitmapCacheOption.OnLoad;
                    image.UriSource = null;
                    image.StreamSource = mem;
                    image.EndInit();
                    image.Freeze();
                    return image;
                }
            }
            catch (Exception)
            {
                // Data that cannot be decoded gives null, just like missing data, so the view
                // shows no bitmap and nothing is thrown.
                return null;
            }
        }

        [ObservableProperty]
        public partial clsBilder? CachedImage { get; set; }

        [ObservableProperty]
        public partial clsBilder? PackageImage { get; set; }

        [ObservableProperty]
        public partial byte[]? CachedImageBinaries { get; set; } = [];

        [ObservableProperty]
        public partial byte[]? PackageImageBinaries { get; set; } = [];

        [ObservableProperty]
        public partial BitmapImage? CachedImageBitmap { get; set; } = null;

        [ObservableProperty]
        public partial BitmapImage? PackageImageBitmap { get; set; } = null;

        [ObservableProperty]
        public partial string CachedImageName { get; set; } = string.Empty;

        [ObservableProperty]
        public partial string PackageImageName { get; set; } = string.Empty;

        [ObservableProperty]
        public partial string CachedImageFileSize { get; set; } = string.Empty;

        [ObservableProperty]
        public partial string PackageImageFileSize { get; set; } = string.Empty;

        [RelayCommand]
        private void SelectPackageImage()
        {
            // The chosen image is passed as it is, even when it is null.
            InputAccepted?.Invoke(this, RequestImageSelectionResult.SelectImage(PackageImage));
        }

        [RelayCommand]
        private void SelectCachedImage()
        {
            InputAccepted?.Invoke(this, RequestImageSelectionResult.SelectImage(CachedImage));
        }

        [RelayCommand]
        private void EnterNewNameForPackageImage()
        {
            // This result carries no image and only signals that the package image should be added
            // separately.
            InputAccepted?.Invoke(this, RequestImageSelectionResult.AddAsSeparateImage);
        }

        [RelayCommand]
        private void CancelInput()
        {
            InputCancelled?.Invoke(this, EventArgs.Empty);
        }
    }
}
