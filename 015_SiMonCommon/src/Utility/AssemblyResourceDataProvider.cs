/*
 * Reads embedded manifest resources from the assembly that declares a given type and returns them
 * as text, bytes, lines or JSON-deserialized objects. It can also copy them, or folders of
 * external test data, into temporary or given directories. Most lookups first build a resource
 * name through the GetFullResourceName overloads: an assembly simple name followed by path
 * segments joined with dots. The lookup then requires an exact match in GetManifestResourceNames
 * before opening the stream. A missing assembly, name or resource yields null, default or an empty
 * sequence rather than an exception, so callers must check results. The file-system helpers build
 * on CreateTempDirectory and GetAssemblyDirectory, and RemoveTestDataDirectory can delete such
 * folders afterwards.
 */
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using Newtonsoft.Json;

using System.Diagnostics.CodeAnalysis;


using System.Runtime.CompilerServices;
using System;
using System.Linq;
using System.Diagnostics;

namespace SiMon_Common.Utility;

public static class AssemblyResourceDataProvider
{
    public static TResult? GetResourceContent<TAssembly, TResult>(params string[] path)
    {
        // Resolves to the params string[] overload below, so the name is built from TAssembly's
        // own assembly name and a miss is traced.
        var contents = GetResourceContent<TAssembly>(path);
        if (contents == null)
            return default;
        // Content is parsed with Newtonsoft.Json; malformed JSON throws here instead of returning
        // default.
        return JsonConvert.DeserializeObject<TResult>(contents);
    }

    /// <summary>
    /// Only the text before the first comma of assemblyName becomes the prefix, so either a simple
    /// name or a full display name works. The lookup still happens in TAssembly's assembly, and
    /// unlike the overload below a miss is not traced.
    /// </summary>
    public static string? GetResourceContent<TAssembly>(string assemblyName, params string[] path)
    {
        var currentAssembly = typeof(TAssembly).Assembly;
        if (currentAssembly == null)
            return null;
        var resourcePath = GetFullResourceName(assemblyName, path);

        if (string.IsNullOrWhiteSpace(resourcePath))
            return null;

        var resources = currentAssembly.GetManifestResourceNames();
        // Contains is an exact, case-sensitive comparison against the manifest names.
        if (!resources.Contains(resourcePath))
            return null;

        using var stream = currentAssembly.GetManifestResourceStream(resourcePath);
        if (stream == null)
            return null;
        using var streamReader = new StreamReader(stream);
        return streamReader.ReadToEnd();
    }
    public static string? GetResourceContent<TAssembly>(params string[] path)
    {
        var currentAssembly = typeof(TAssembly).Assembly;
        if (currentAssembly == null)
            return null;
        // For an assembly whose FullName is 'My.Lib, Version=...' and segments ('Data',
        // 'items.json') the name becomes 'My.Lib.Data.items.json'.
        var resourcePath = GetFullResourceName(currentAssembly, path);

        if (string.IsNullOrWhiteSpace(resourcePath))
            return null;

        var resources = currentAssembly.GetManifestResourceNames();
        if (!resources.Contains(resourcePath)) 
        {
            // On a miss every available name is written to the trace, so a misspelled segment can
            // be compared against what the assembly really contains.
            Trace.TraceWarning($"Embedded resource '{resourcePath}' not found, available resources:");
            foreach (var resource in resources)
            {
                Trace.TraceInformation(resource);
            }
            return null;
        }

        using var stream = currentAssembly.GetManifestResourceStream(resourcePath);
        if (stream == null)
            return null;
        using var streamReader = new StreamReader(stream);
        return streamReader.ReadToEnd();
    }
    
    /// <summary>
    /// Same steps as the params overload, but accepts any sequence of segments, such as a list
    /// built at runtime.
    /// </summary>
    public static string? GetResourceContent<TAssembly>(IEnumerable<string> path)
    {
        var currentAssembly = typeof(TAssembly).Assembly;
        if (currentAssembly == null)
            return null;
        var resourcePath = GetFullResourceName(currentAssembly, path);

        if (string.IsNullOrWhiteSpace(resourcePath))
            return null;

        var resources = currentAssembly.GetManifestResourceNames();
        if (!resources.Contains(resourcePath)) 
        {
            Trace.TraceWarning($"Embedded resource '{resourcePath}' not found, available resources:");
            foreach (var resource in resources)
            {
                Trace.TraceInformation(resource);
            }
            return null;
        }

        using var stream = currentAssembly.GetManifestResourceStream(resourcePath);
        if (stream == null)
            return null;
        using var streamReader = new StreamReader(stream);
        return streamReader.ReadToEnd();
    }
    
    public static TResult? GetResourceForFullResourcePath<TAssembly, TResult>(string resourcePath, bool checkForAssemblyName = true)
    {
        var contents = GetResourceContentForFullResourcePath<TAssembly>(resourcePath, checkForAssemblyName);
        if (contents == null)
            return default;
        return JsonConvert.DeserializeObject<TResult>(contents);
    }

    public static TResult? GetResourceForFullResourcePath<TResult>(Assembly assembly, string resourcePath, bool checkForAssemblyName = true)
    {
        var contents = GetResourceContentForFullResourcePath(assembly, resourcePath, checkForAssemblyName);
        if (contents == null)
            return default;
        return JsonConvert.DeserializeObject<TResult>(contents);
    }

    public static string? GetResourceContentForFullResourcePath<TAssembly>(string resourcePath, bool checkForAssemblyName = true)
    {
        var currentAssembly = typeof(TAssembly).Assembly;

        return GetResourceContentForFullResourcePath(currentAssembly, resourcePath, checkForAssemblyName);
    }

    /// <summary>
    /// With checkForAssemblyName, names not beginning with the assembly's simple name are rejected
    /// before the manifest is scanned; StartsWith here is case-sensitive. Passing false allows any
    /// exact manifest name, as CopyResourceToTempDirectoryForFullResourcePath does.
    /// </summary>
    public static string? GetResourceContentForFullResourcePath(Assembly? assembly, string resourcePath, bool checkForAssemblyName = true)
    {
        if (assembly == null)
            return null;
        var assemblyName = assembly.GetName().Name;
        if (assemblyName == null)
            return null;
        if (checkForAssemblyName && !resourcePath.StartsWith(assemblyName))
            return null;

        var resources = assembly.GetManifestResourceNames();

        if (!resources.Contains(resourcePath))
            return null;

        using var stream = assembly.GetManifestResourceStream(resourcePath);
        if (stream == null)
            return null;

        using var streamReader = new StreamReader(stream);
        return streamReader.ReadToEnd();
    }
    
    public static byte[]? GetResourceContentAsBytes<TAssembly>(params string[] path)
    {
        var currentAssembly = typeof(TAssembly).Assembly;
        if (currentAssembly == null)
            return null;
        var resourcePath = GetFullResourceName(currentAssembly, path);

        if (string.IsNullOrWhiteSpace(resourcePath))
            return null;

        var resources = currentAssembly.GetManifestResourceNames();
        if (!resources.Contains(resourcePath))
            return null;

        using var stream = currentAssembly.GetManifestResourceStream(resourcePath);
        if (stream == null)
            return null;

        // The whole resource stream is copied into a MemoryStream and returned as one array.
        byte[]? contents = null;
        using (var memoryStream = new MemoryStream())
        {
            stream.CopyTo(memoryStream);
            contents = memoryStream.ToArray();
        }

        return contents;
    }

    /// <summary>
    /// Unlike GetResourceContentForFullResourcePath, a null simple name only fails the call when
    /// the prefix check is enabled.
    /// </summary>
    public static byte[]? GetResourceContentForFullResourcePathAsBytes<TAssembly>(string resourcePath, bool checkAssemblyName = true)
    {
        var currentAssembly = typeof(TAssembly).Assembly;
        if (currentAssembly == null)
            return null;

        if (checkAssemblyName)
        {
            var assemblyName = currentAssembly.GetName().Name;
            if (assemblyName == null || !resourcePath.StartsWith(assemblyName))
                return null;
        }

        var resources = currentAssembly.GetManifestResourceNames();
        if (!resources.Contains(resourcePath))
            return null;

        using var stream = currentAssembly.GetManifestResourceStream(resourcePath);
        if (stream == null)
            return null;

        byte[]? contents = null;
        using (var memoryStream = new MemoryStream())
        {
            stream.CopyTo(memoryStream);
            contents = memoryStream.ToArray();
        }
        return contents;
    }

    
    /// <summary>
    /// Iterator method: nothing, not even the assembly lookup, runs until enumeration starts. The
    /// stream and reader stay open until the enumeration ends or its enumerator is disposed. Every
    /// failure ends the sequence empty.
    /// </summary>
    public static IEnumerable<string> GetResourceContentByLinesForAssembly<TAssembly>(params string[] path)
    {
        var currentAssembly = typeof(TAssembly).Assembly;
        if (currentAssembly == null)
            yield break;
        var resourcePath = GetFullResourceName(currentAssembly, path);

        if (string.IsNullOrWhiteSpace(resourcePath))
            yield break;

        var resources = currentAssembly.GetManifestResourceNames();
        if (!resources.Contains(resourcePath))
            yield break;

        using var stream = currentAssembly.GetManifestResourceStream(resourcePath);
        if (stream == null)
            yield break;

        using var streamReader = new StreamReader(stream);

        // ReadLine strips line terminators and returns null at the end, which stops the loop; an
        // empty resource yields no lines.
        while (streamReader.ReadLine() is { } line)
        {
            yield return line;
        }
    }
    /// <summary>
    /// Prefix taken from assemblyName as in the string-based GetResourceContent, while the resource
    /// is read from TAssembly's assembly.
    /// </summary>
    public static IEnumerable<string> GetResourceContentByLines<TAssembly>(string assemblyName, params string[] path)
    {
        var currentAssembly = typeof(TAssembly).Assembly;
        if (currentAssembly == null)
            yield break;
        var resourcePath = GetFullResourceName(assemblyName, path);

        if (string.IsNullOrWhiteSpace(resourcePath))
            yield break;

        var resources = currentAssembly.GetManifestResourceNames();
        if (!resources.Contains(resourcePath))
            yield break;

        using var stream = currentAssembly.GetManifestResourceStream(resourcePath);
        if (stream == null)
            yield break;

        using var streamReader = new StreamReader(stream);

        while (streamReader.ReadLine() is { } line)
        {
            yield return line;
        }
    }

    /// <summary>
    /// Matching is a prefix test that ignores case under the current culture. With
    /// prependAssemblyName on 'My.Lib', segments ('Data', 'Sub') give the filter 'My.Lib.Data.Sub',
    /// which also matches 'My.Lib.Data.Subset.txt'.
    /// </summary>
    public static string[] GetResourceNamesStartingWith<TAssembly>(bool prependAssemblyName, params string[] path)
    {
        var assembly = typeof(TAssembly).Assembly;
        if (assembly == null)
            return [];

        var names = assembly.GetManifestResourceNames();

        var key = string.Join('.', path);

        // With an empty path and prependAssemblyName, the filter is the assembly name followed by
        // a dot.
        string filter = prependAssemblyName ? string.Join('.', [assembly.GetName().Name, key]) : key;

        return [..names.Where(x => x.StartsWith(filter, StringComparison.CurrentCultureIgnoreCase))];
    }

    public static string[] GetResourceNames<TAssembly>()
    {
        var assembly = typeof(TAssembly).Assembly;
        if (assembly == null)
            return [];

        return GetResourceNames(assembly);
    }

    /// <summary>
    /// Returns the names exactly as the runtime reports them; a null assembly gives an empty array.
    /// </summary>
    public static string[] GetResourceNames(Assembly assembly)
    {
        if (assembly == null)
            return [];

        var resourceNames = assembly.GetManifestResourceNames();

        return resourceNames;
    }

    public static string? GetFullResourceName<TAssembly>(params string[] path)
    {
        var currentAssembly = typeof(TAssembly).Assembly;
        if (currentAssembly == null)
            return null;

        return GetFullResourceName(currentAssembly, path);
    }

    public static string? GetFullResourceName(this Assembly assembly, params string[] path)
        => assembly.GetFullResourceName(path.ToList());

    /// <summary>
    /// The simple name is the part of FullName before the first comma. Segments are joined with
    /// dots and appended after one more dot, so an empty path gives the name with a trailing dot.
    /// </summary>
    public static string? GetFullResourceName(this Assembly assembly, IEnumerable<string> path)
    {

        var nameToSplit = assembly.FullName;
        if (nameToSplit == null)
            return null;
        var nameSplit = nameToSplit.Split(',');

        if (nameSplit.Length == 0)
            return null;
        var currentAssemblyNamespace = nameSplit[0];

        var joinedPath = string.Join('.', path);

        var resourcePath = $"{currentAssemblyNamespace}.{joinedPath}";

        return resourcePath;
    }

    /// <summary>
    /// Same construction from a caller-supplied string: null gives null, and a string without
    /// commas is used whole.
    /// </summary>
    public static string? GetFullResourceName(string assemblyNamespace, string[] pathSegments)
    {
        if (assemblyNamespace == null)
            return null;
        var nameSplit = assemblyNamespace.Split(',');

        if (nameSplit.Length == 0)
            return null;
        var currentAssemblyNamespace = nameSplit[0];

        var joinedPath = string.Join('.', pathSegments);

        var resourcePath = $"{currentAssemblyNamespace}.{joinedPath}";

        return resourcePath;
    }

    /// <summary>
    /// Copies only the top-level files of &lt;assembly
    /// folder&gt;/TestData/External/&lt;directoryName&gt; into a new temp directory, without
    /// subfolders, and returns that directory's path. Returns null if the source folder is missing
    /// or any copy fails.
    /// </summary>
    public static string? CreateCopyForExternalTestData<TAssembly>(string directoryName)
    {
        var externalTestDataDirectory = GetExternalTestDataDirectory<TAssembly>(directoryName);
        if (externalTestDataDirectory == null)
            return null;

        if (!Directory.Exists(externalTestDataDirectory))
            return null;

        var files = Directory.GetFiles(externalTestDataDirectory).ToList();

        var tempDirectory = CreateTempDirectory().FullName;

        if (!CopyFiles(tempDirectory, files))
            return null;

        return tempDirectory;
    }


    /// <summary>
    /// Text is written with File.WriteAllText's default UTF-8 encoding; binary resources are copied
    /// by CopyResourceAsBytes instead.
    /// </summary>
    public static string? CopyResourceToTempDirectory<TAssembly>(string fileName, string[] pathSegmentsToResource)
    {
        var tempDirectory = CreateTempDirectory().FullName;
        if (!Directory.Exists(tempDirectory))
            return null;

        var resourceContent = GetResourceContent<TAssembly>(pathSegmentsToResource);

        if (resourceContent == null)
            return null;

        var targetFilePath = Path.Combine(tempDirectory, fileName);

        if (string.IsNullOrWhiteSpace(targetFilePath))
            return null;

        File.WriteAllText(targetFilePath, resourceContent);

        return targetFilePath;
    }
    
    public static string? CopyResourceToTempDirectoryForFullResourcePath<TAssembly>(string fileName, string resourcePath)
    {
        var tempDirectory = CreateTempDirectory().FullName;
        if (!Directory.Exists(tempDirectory))
            return null;

        // Passing false skips the assembly-name prefix check, so any exact manifest name can be
        // copied.
        var resourceContent = GetResourceContentForFullResourcePath<TAssembly>(resourcePath, false);

        if (resourceContent == null)
            return null;

        var targetFilePath = Path.Combine(tempDirectory, fileName);

        if (string.IsNullOrWhiteSpace(targetFilePath))
            return null;

        File.WriteAllText(targetFilePath, resourceContent);

        return targetFilePath;
    }

    /// <summary>
    /// The target directory is not created here, and a missing one returns null; an existing file
    /// named fileName is overwritten.
    /// </summary>
    public static string? CopyResourceToDirectory<TAssembly>(string fileName, string directory, string[] pathSegmentsToResource)
    {
        if (!Directory.Exists(directory))
            return null;

        var resourceContent = GetResourceContent<TAssembly>(pathSegmentsToResource);

        if (resourceContent == null)
            return null;

        var targetFilePath = Path.Combine(directory, fileName);

        if (string.IsNullOrWhiteSpace(targetFilePath))
            return null;

        File.WriteAllText(targetFilePath, resourceContent);

        return targetFilePath;
    }


    public static string? CopyResourceAsBytesToTempDirectory<TAssembly>(string filename, params string[] resourcePath)
    {
        var tempDirectory = CreateTempDirectory().FullName;
        if (!Directory.Exists(tempDirectory))
            return null;

        return CopyResourceAsBytes<TAssembly>(filename, tempDirectory, resourcePath);
    }

    public static string? CopyResourceAsBytes<TAssembly>(string filename, string targetFolder, params string[] resourcePath)
    {
        // filename is appended as the last segment, so resourcePath ('Images') with filename
        // 'logo.png' reads 'My.Lib.Images.logo.png' and writes targetFolder/logo.png.
        var bytesFromFile = GetResourceContentAsBytes<TAssembly>([..resourcePath, filename]);
        if (bytesFromFile == null)
            return null;

        var targetFilePath = Path.Combine(targetFolder, filename);

        File.WriteAllBytes(targetFilePath, bytesFromFile);

        return targetFilePath;
    }

    /// <summary>
    /// Draws random names under the system temp path until one does not exist, then creates it, so
    /// the returned DirectoryInfo already exists on disk.
    /// </summary>
    public static DirectoryInfo CreateTempDirectory()
    {
        DirectoryInfo tempDirectory;
        do
        {
            var temporaryFolder = Path.GetTempPath();
            var temporaryDirectoryName = Path.GetRandomFileName();
            var totalTemporaryFolderName = Path.Combine(temporaryFolder, temporaryDirectoryName);
            tempDirectory = new DirectoryInfo(totalTemporaryFolderName);
        } while (tempDirectory.Exists);

        tempDirectory.Create();

        return tempDirectory;
    }

    /// <summary>
    /// Stops at the first failing copy and returns false, leaving the files copied so far.
    /// File.Copy without overwrite also fails when the target already exists.
    /// </summary>
    private static bool CopyFiles(string destination, List<string> files)
    {
        foreach (var file in files)
        {
            var filename = Path.GetFileName(file);
            var newFilename = Path.Combine(destination, filename);
            try
            {
                File.Copy(file, newFilename);
            }
            catch (Exception)
            {
                return false;
            }
        }

        return true;
    }

    public static string? GetExternalTestDataDirectory<TAssembly>(string directoryName)
    {
        var assemblyDirectory = GetAssemblyDirectory<TAssembly>();
        if (assemblyDirectory == null)
            return null;

        return Path.Combine(assemblyDirectory, "TestData", "External", directoryName);
    }

    /// <summary>
    /// Relies on Assembly.Location, which is empty for assemblies loaded from bytes or bundled into
    /// a single file; that case yields null.
    /// </summary>
    public static string? GetAssemblyDirectory<TAssembly>()
    {
        var currentAssembly = typeof(TAssembly).Assembly;
        if (currentAssembly == null)
            return null;
        var currentPath = currentAssembly.Location;
        if (string.IsNullOrWhiteSpace(currentPath))
            return null;

        return Path.GetDirectoryName(currentPath);
    }

    /// <summary>
    /// Walks from the assembly folder up through each parent and returns the first folder holding a
    /// .csproj or .vbproj file. Reaching the file-system root without one returns null. The
    /// extension match is case-sensitive.
    /// </summary>
    public static DirectoryInfo? GetProjectRoot<TAssembly>()
    {
        var directoryPath = GetAssemblyDirectory<TAssembly>();

        if (directoryPath == null)
            return null;

        var foundProject = false;

        var directoryInfo = new DirectoryInfo(directoryPath);

        while (directoryInfo != null)
        {
            var files = directoryInfo.GetFiles();
            if (files.Any((x) =>
            {
                return x.Extension switch
                {
                    ".vbproj" => true,
                    ".csproj" => true,
                    _ => false,
                };
            }))
            {
                foundProject = true;
                break;
            }

            directoryInfo = directoryInfo.Parent;
        }

        if (!foundProject)
            return null;

        return directoryInfo;
    }
    /// <summary>
    /// Deletes recursively and ignores every exception, so a locked or already removed folder gives
    /// the caller no error.
    /// </summary>
    public static void RemoveTestDataDirectory(string directoryPath)
    {
        if (string.IsNullOrWhiteSpace(directoryPath))
            return;
        if (!Directory.Exists(directoryPath))
            return;
        try
        {
            Directory.Delete(directoryPath, true);
        }
        catch (Exception)
        {

        }
    }
}
