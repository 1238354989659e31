using System.IO;

namespace SiMon_Common.Utility;

/// <summary>
///     Helper that provides convenient file interactions
/// </summary>
public static class FileHelper
{
    /// <summary>
    ///     Creates and provides a temporary directory path
    /// </summary>
    public static string GetTemporaryDirectory()
    {
        // GetTempFileName reserves a unique name by creating an empty file. That file is then
        // replaced by a directory with the same name.
        var tempPath = Path.GetTempFileName();
        File.Delete(tempPath);
        Directory.CreateDirectory(tempPath);
        return tempPath;
    }
}
