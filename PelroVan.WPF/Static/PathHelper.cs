using System;

namespace PelroVan.WPF.Static
{
    /// <summary>
    /// Provides utilities for resolving common file-system paths within the SiMon WPF assemblies.
    /// </summary>
    public static class PathHelper
    {
        /// <summary>
        /// Gets the directory from which the executing assembly is loaded.
        /// </summary>
        /// <returns>The absolute directory path, or <c>null</c> if the assembly location cannot be determined.</returns>
        public static string? AssemblyDirectory
        {
            get
            {
                var assemblyLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
                // UriBuilder and UnescapeDataString turn escaped characters such as %20 back into
                // plain characters before the directory is taken.
                var uri = new UriBuilder(assemblyLocation);
                var path = Uri.UnescapeDataString(uri.Path);
                // GetDirectoryName removes the file name and returns null when the path has no
                // directory part.
                return System.IO.Path.GetDirectoryName(path);
            }
        }
    }
}
