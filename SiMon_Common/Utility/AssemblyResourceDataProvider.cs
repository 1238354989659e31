using System.IO;
using System.Reflection;
using Newtonsoft.Json;

namespace SiMon_Common.Utility;

/// <summary>
///     Provides access to embedded assembly resources and external test data
/// </summary>
public static class AssemblyResourceDataProvider
{
    /// <summary>
    ///     Reads text content from an embedded assembly resource
    /// </summary>
    /// <typeparam name="TAssembly">Type, that defines the assembly, that provides the resource</typeparam>
    /// <typeparam name="TResult">Type to be deserialized from the customfile</typeparam>
    /// <param name="path">Path segments of the resource file</param>
    /// <returns>Content of the resource, null in case of failure</returns>
    public static TResult GetResourceContent<TAssembly, TResult>(params string[] path)
    {
        // A string array alone resolves to the path-only overload, so the resource name is
        // prefixed with the simple name of TAssembly's assembly.
        var json = GetResourceContent<TAssembly>(path);
        // A missing resource yields default(TResult): null for reference types, a zero value for
        // structs. Malformed JSON is not caught, and the deserializer's exception propagates.
        if (json == null) return default;
        return JsonConvert.DeserializeObject<TResult>(json);
    }

    /// <summary>
    ///     Reads text content from an embedded assembly resource
    /// </summary>
    /// <typeparam name="TAssembly">Type, that defines the assembly, that provides the resource</typeparam>
    /// <param name="assemblyName">Name of the assembly</param>
    /// <param name="path">Path segments of the resource file</param>
    /// <returns>Content of the resource, null in case of failure</returns>
    public static string GetResourceContent<TAssembly>(string assemblyName, params string[] path)
    {
        var assembly = typeof(TAssembly).Assembly;

        if (assembly == null) return null;

        var pathName = GetFullResourceName(assemblyName, path);
        if (string.IsNullOrWhiteSpace(pathName)) return null;
        var resourceNames = assembly.GetManifestResourceNames();

        // The match is exact and case-sensitive. A name that differs only in case returns null.
        if (!resourceNames.Contains(pathName)) return null;

        using var stream = assembly.GetManifestResourceStream(pathName);
        if (stream is null)
        {
            return null;
        }

        // StreamReader defaults to UTF-8 and honours a byte order mark if one is present.
        using var reader = new StreamReader(stream);
        return reader.ReadToEnd();
    }

    /// <summary>
    ///     Reads text content from an embedded assembly resource
    /// </summary>
    /// <typeparam name="TAssembly">Type, that defines the assembly, that provides the resource</typeparam>
    /// <param name="path">Path segments of the resource file</param>
    /// <returns>Content of the resource, null in case of failure</returns>
    public static string GetResourceContent<TAssembly>(params string[] path)
    {
        var assembly = typeof(TAssembly).Assembly;

        if (assembly == null) return null;

        // The prefix is the simple name taken from assembly.FullName.
        var pathName = GetFullResourceName(assembly, path);
        if (string.IsNullOrWhiteSpace(pathName)) return null;

        var resourceNames = assembly.GetManifestResourceNames();

        if (!resourceNames.Contains(pathName)) return null;

        using var stream = assembly.GetManifestResourceStream(pathName);
        if (stream is null)
        {
            return null;
        }

        using var reader = new StreamReader(stream);
        return reader.ReadToEnd();
    }

    /// <summary>
    ///     Reads text content from an embedded resource stream
    /// </summary>
    /// <typeparam name="TAssembly">Type, that defines the assembly, that provides the resource</typeparam>
    /// <param name="resourcePath">Path to the resource that contains the requested stream</param>
    /// <returns>Content of the stream as string</returns>
    public static string GetResourceContentForFullResourcePath<TAssembly>(string resourcePath)
    {
        var assembly = typeof(TAssembly).Assembly;
        if (assembly == null) return null;

        // Safety check for requested name within the Project namespace
        var assemblyName = assembly.GetName().Name;
        // This is a plain textual prefix check, so "Foo" also admits "FooBar.x" as long as this
        // assembly lists that name. A null resourcePath throws here.
        if (assemblyName == null || !resourcePath.StartsWith(assemblyName)) return null;

        var resourceNames = assembly.GetManifestResourceNames();
        if (!resourceNames.Contains(resourcePath)) return null;

        using var stream = assembly.GetManifestResourceStream(resourcePath);
        if (stream is null)
        {
            return null;
        }

        using var reader = new StreamReader(stream);
        return reader.ReadToEnd();
    }


    /// <summary>
    ///     Reads binary content from an embedded assembly resource
    /// </summary>
    /// <typeparam name="TAssembly">Type, that defines the assembly, that provides the resource</typeparam>
    /// <param name="path">Path segments of the resource file</param>
    /// <returns>Content of the resource, null in case of failure</returns>
    public static byte[] GetResourceContentAsBytes<TAssembly>(params string[] path)
    {
        var assembly = typeof(TAssembly).Assembly;
        if (assembly == null) return null;

        var pathName = GetFullResourceName(assembly, path);
        if (string.IsNullOrWhiteSpace(pathName)) return null;

        var resourceNames = assembly.GetManifestResourceNames();

        if (!resourceNames.Contains(pathName)) return null;

        using var stream = assembly.GetManifestResourceStream(pathName);
        if (stream is null)
        {
            return null;
        }

        // The whole resource is buffered in memory. ToArray then returns a separate copy of it.
        using var memoryStream = new MemoryStream();
        stream.CopyTo(memoryStream);
        return memoryStream.ToArray();
    }

    /// <summary>
    ///     Reads binary content from an embedded resource stream
    /// </summary>
    /// <typeparam name="TAssembly">Type, that defines the assembly, that provides the resource</typeparam>
    /// <param name="resourcePath">Path to the resource that contains the requested stream</param>
    /// <param name="checkAssemblyName">True, if the resource path must start with the assembly name</param>
    /// <returns>Content of the stream as byte array</returns>
    public static byte[] GetResourceContentForFullResourcePathAsBytes<TAssembly>(string resourcePath,
        bool checkAssemblyName = true)
    {
        var assembly = typeof(TAssembly).Assembly;
        if (assembly == null) return null;

        // When false, any name the assembly lists is accepted, whatever its prefix.
        if (checkAssemblyName)
        {
            // Safety check for requested name within the Project namespace
            var assemblyName = assembly.GetName().Name;
            if (assemblyName == null || !resourcePath.StartsWith(assemblyName))
            {
                return null;
            }
        }

        var resourceNames = assembly.GetManifestResourceNames();
        if (!resourceNames.Contains(resourcePath)) return null;

        using var stream = assembly.GetManifestResourceStream(resourcePath);
        if (stream is null)
        {
            return null;
        }

        using var memoryStream = new MemoryStream();
        stream.CopyTo(memoryStream);
        return memoryStream.ToArray();
    }

    /// <summary>
    ///     Reads the content of an embedded assembly resource
    /// </summary>
    /// <typeparam name="TAssembly">Type, that defines the assembly, that provides the resource</typeparam>
    /// <param name="assemblyName">Name of the assembly</param>
    /// <param name="path">Path segments of the resource file</param>
    /// <returns>Content of the resource, null in case of failure</returns>
    public static IEnumerable<string> GetResourceContentByLines<TAssembly>(string assemblyName, params string[] path)
    {
        var assembly = typeof(TAssembly).Assembly;

        // This is an iterator, so nothing runs until enumeration starts. The stream stays open
        // until enumeration ends or the enumerator is disposed. Every new enumeration reopens the
        // resource.
        if (assembly == null) yield break;

        var pathName = GetFullResourceName(assemblyName, path);
        if (string.IsNullOrWhiteSpace(pathName)) yield break;
        var resourceNames = assembly.GetManifestResourceNames();

        if (!resourceNames.Contains(pathName)) yield break;

        using var stream = assembly.GetManifestResourceStream(pathName);
        if (stream is null)
        {
            yield break;
        }

        using var reader = new StreamReader(stream);
        string line;
        // ReadLine strips "\r\n" or "\n". A trailing newline at the end of the file does not
        // produce an extra empty line.
        while ((line = reader.ReadLine()) != null)
        {
            yield return line;
        }
    }

    /// <summary>
    ///     Provides the associated resource names as string array
    /// </summary>
    /// <typeparam name="TAssembly">Type, that defines the assembly, that provides the resource</typeparam>
    /// <returns>Array with names of resources</returns>
    public static string[] GetResourceNames<TAssembly>()
    {
        var assembly = typeof(TAssembly).Assembly;
        return assembly == null
            ? Array.Empty<string>()
            : assembly.GetManifestResourceNames();
    }

    /// <summary>
    ///     Returns the full resource path based on a relative file path (and the current assembly) in a platform independent manner
    /// </summary>
    /// <param name="assembly">Assembly, containing the resource</param>
    /// <param name="path">Relative path of a resource</param>
    /// <returns>Full path that can be used as input of <see cref="Assembly.GetManifestResourceStream(string)" /></returns>
    // Pattern: AssemblyName.folder1.folder2.file
    public static string GetFullResourceName(this Assembly assembly, params string[] path)
    {
        var assemblyFullName = assembly.FullName;
        if (assemblyFullName == null) return null;
        // FullName has the form "Name, Version=..., Culture=..., PublicKeyToken=...", and the part
        // before the first comma is the simple name.
        var splitBySeparator = assemblyFullName.Split(',');
        if (splitBySeparator.Length == 0) return null;
        var assemblyName = splitBySeparator[0];
        // Segments are joined with dots. For example, ("Data", "Sub", "a.json") gives
        // "Name.Data.Sub.a.json". An empty path leaves a trailing dot, "Name.", which matches no
        // file resource.
        var filePath = string.Join('.', path);
        return assemblyName + "." + filePath;
    }

    /// <summary>
    ///     Returns the full resource path based on a relative file path (and the current assembly) in a platform independent manner
    /// </summary>
    /// <param name="assemblyNamespace">Namespace of the assembly, containing the resource</param>
    /// <param name="pathSegments">Relative path of a resource</param>
    /// <returns>Full path that can be used as input of <see cref="Assembly.GetManifestResourceStream(string)" /></returns>
    // Pattern: AssemblyName.folder1.folder2.file
    public static string GetFullResourceName(string assemblyNamespace, string[] pathSegments)
    {
        if (assemblyNamespace == null) return null;
        // Accepts either a simple name or a full display name. Both reduce to the text before the
        // first comma.
        var splitBySeparator = assemblyNamespace.Split(',');
        if (splitBySeparator.Length == 0) return null;
        var assemblyName = splitBySeparator[0];
        var filePath = string.Join('.', pathSegments);
        return assemblyName + "." + filePath;
    }

    /// <summary>
    ///     Copies the files of the external test data directory into a new temporary folder and returns the temporary folderpath (cleanup is required afterwards)
    /// </summary>
    /// <param name="directoryName">Directory, containing the data to copy</param>
    /// <typeparam name="TAssembly">Assembly type, defining the assembly, containing the external test data</typeparam>
    /// <returns>Path of the temporary folder, null in case of failure</returns>
    public static string CreateCopyForExternalTestData<TAssembly>(string directoryName)
    {
        // Resolves to <assembly directory>/TestData/External/<directoryName>.
        var dataPath = GetExternalTestDataDirectory<TAssembly>(directoryName);
        if (dataPath == null) return null;

        if (!Directory.Exists(dataPath))
        {
            return null;
        }

        // Only top-level files are copied. Subdirectories and their contents are left out.
        var files = Directory.GetFiles(dataPath).ToList();

        // Copy the files into a new, not yet existing directory
        string destinationDir;
        // GetRandomFileName returns a random name and creates nothing, so the loop retries until
        // the name is not yet taken in the temp folder.
        do
        {
            var specialDir = Path.GetTempPath();
            var randomLilDir = Path.GetRandomFileName();
            destinationDir = Path.Combine(specialDir, randomLilDir);
        }
        while (Directory.Exists(destinationDir));

        // The directory exists before any file is copied. When a copy fails, the method still
        // returns null.
        Directory.CreateDirectory(destinationDir);

        // The first failing copy stops the loop, so later files are not copied.
        var copyDirFunctionSuccessful = CopyFiles(destinationDir, files);
        return !copyDirFunctionSuccessful ? null : destinationDir;
    }

    /// <summary>
    ///     Copies all files of the given list to the destination
    /// </summary>
    /// <param name="destination">Directory to copy the data to</param>
    /// <param name="files">List of files to copy</param>
    private static bool CopyFiles(string destination, List<string> files)
    {
        foreach (var sourcePath in files)
        {
            var fileName = Path.GetFileName(sourcePath);
            var destinationPath = Path.Combine(destination, fileName);
            try
            {
                // Copy does not overwrite, so it throws if the target already exists. Any
                // exception is reduced to a false result.
                File.Copy(sourcePath, destinationPath);
            }
            catch (Exception)
            {
                return false;
            }
        }

        return true;
    }

    /// <summary>
    ///     Returns the path to the external test data directory next to the assembly
    /// </summary>
    /// <typeparam name="TAssembly">Assembly type, defining the assembly, containing the external test data</typeparam>
    public static string GetExternalTestDataDirectory<TAssembly>(string directoryName)
    {
        var currentDllDirectory = GetAssemblyDirectory<TAssembly>();
        if (currentDllDirectory == null) return null;
        // A null directoryName makes Path.Combine throw.
        return Path.Combine(currentDllDirectory, "TestData", "External", directoryName);
    }

    /// <summary>
    ///     Returns the path to the assembly
    /// </summary>
    /// <typeparam name="TAssembly">Assembly type, defining the assembly, containing the external test data</typeparam>
    public static string GetAssemblyDirectory<TAssembly>()
    {
        var currentDll = typeof(TAssembly).Assembly;
        if (currentDll == null) return null;
        // Location is empty for assemblies loaded from bytes or bundled into a single-file app. In
        // that case null is returned.
        var currentDllPath = currentDll.Location;
        if (string.IsNullOrWhiteSpace(currentDllPath)) return null;
        return Path.GetDirectoryName(currentDllPath);
    }

    /// <summary>
    ///     Removes a directory and all contained files
    /// </summary>
    /// <param name="directoryPath">Path to the directory to remove</param>
    public static void RemoveTestDataDirectory(string directoryPath)
    {
        // Null, blank or missing paths are ignored. Callers can therefore pass the null returned
        // by a failed CreateCopyForExternalTestData.
        if (string.IsNullOrWhiteSpace(directoryPath)) return;
        if (!Directory.Exists(directoryPath)) return;
        try
        {
            // The delete is recursive. Failures are swallowed, so cleanup never throws but may
            // leave part of the directory behind.
            Directory.Delete(directoryPath, true);
        }
        catch (Exception)
        {
            // ignored
        }
    }
}
