/*
 * Thin file-system helpers: one deletes a directory and one sums the sizes of every file below a
 * folder.
 */
using PelroVan.WPF.Interfaces.Services;
using System.IO;
using System.Linq;

namespace PelroVan.WPF.Services
{
    public class DefaultFileSystemService : IFileSystemService
    {
        #region CTOR

        public DefaultFileSystemService()
        {
        }

        #endregion

        public void DeleteDirectory(string folderPath, bool recursive = false)
        {
            // With recursive false, Directory.Delete throws IOException for a directory that still
            // has contents.
            Directory.Delete(folderPath, recursive);
        }

        public long GetDirectorySize(string folderPath)
        {
            if (string.IsNullOrWhiteSpace(folderPath) || !Directory.Exists(folderPath))
            {
                return 0;
            }
            var folderInfo = new DirectoryInfo(folderPath);
            // Counts files in all subdirectories; for example, files of 100 and 250 bytes give
            // 350. A blank or missing path returns 0 above.
            return folderInfo.EnumerateFiles("*.*", SearchOption.AllDirectories).Sum(fi => fi.Length);
        }
    }
}
