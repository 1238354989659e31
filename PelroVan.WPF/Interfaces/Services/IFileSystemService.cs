namespace PelroVan.WPF.Interfaces.Services
{
    /// <summary>
    /// The directory operations of DefaultFileSystemService.
    /// </summary>
    public interface IFileSystemService
    {
        void DeleteDirectory(string folderPath, bool recursive = false);

        long GetDirectorySize(string folderPath);
    }
}
