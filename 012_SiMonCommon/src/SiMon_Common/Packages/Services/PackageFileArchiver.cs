/*
 * Extracts and creates AES-256 encrypted zip packages with SharpZipLib. The zip password is the
 * package name: extraction takes it from the file name via PackageNameInfo, and creation takes it
 * from PackageInformation.Name, so an archive opens only when both yield the same name. Failures
 * are logged and returned as error values rather than thrown.
 */
using ICSharpCode.SharpZipLib.Zip;
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.Services;

/// <summary>
/// The standard implementation for the package file archiver
/// </summary>
public class PackageFileArchiver : IPackageFileArchiver
{
	/// <summary>
	/// Creates a new instance of an extractor
	/// </summary>
	public PackageFileArchiver(IExtendedLogger logger)
	{
		_Logger = logger;
	}
	private readonly IExtendedLogger _Logger;

	/// <inheritdoc />
	public ExtractionResult ExtractPackageToTempDirectory(string packageFilePath)
	{
		// Each call extracts into a fresh folder under the temp path named by
		// Path.GetRandomFileName, so repeated extractions of one package don't collide.
		var tempPath = Path.GetTempPath();
		var packageGuid = Path.GetRandomFileName();
		var targetDirectory = Path.Combine(tempPath, "simon", "packages", packageGuid);
		var result = ExtractPackage(packageFilePath, targetDirectory);
		return result;
	}

	/// <inheritdoc />
	public ExtractionResult ExtractPackage(string packageFilePath, string targetDirectory)
	{
		var packageFile = new FileInfo(packageFilePath);

		if (!packageFile.Exists)
		{
			var message = $"Package file '{packageFilePath}' does not exist";
			_Logger.LogError(message);
			return new ExtractionResult(message.AsError());
		}

		var packageName = Path.GetFileNameWithoutExtension(packageFile.Name);
		// The file name without its extension must parse as a package name, because the parsed
		// name is the zip password.
		if (!PackageNameInfo.TryParsePackageName(packageName, out var parsedPackageName))
		{
			var message = $"Package file '{packageName}' has an unexpected name";
			_Logger.LogError(message);
			return new ExtractionResult(message.AsError());
		}

		var targetDirectoryInfo = new DirectoryInfo(targetDirectory);
		// A missing target folder is created, including any missing parent folders.
		if (!targetDirectoryInfo.Exists)
			targetDirectoryInfo.Create();

		var zipBasedExtractor = new FastZip
		{
			Password = parsedPackageName.PackageName,
			EntryEncryptionMethod = GetEncryptionMethod()
		};

		try
		{
			zipBasedExtractor.ExtractZip(packageFilePath, targetDirectory, string.Empty);

		}
		catch (Exception ex)
		{
			var message = $"Failed to extract archive from '{packageFilePath}'";
			_Logger.LogError(message, ex);

			// Any exception while reading the archive becomes an error result that carries the
			// exception.
			return new ExtractionResult(message.AsError(ex));
		}

		return new ExtractionResult(new Extracted(targetDirectory));
	}

	public SuccessOrError CreateArchive(string sourceDirectory, string targetDirectory, PackageInformation packageInfo)
	{
		var packageName = packageInfo.Name;
		var archiveFilename = packageInfo.GetFileName();
		var password = packageName;
		var targetFile = Path.Combine(targetDirectory, archiveFilename);
		// An existing archive with the same file name is deleted first, so the new archive
		// replaces it.
		if (File.Exists(targetFile)) File.Delete(targetFile);

		// Uses the fastest compression level; the password and encryption method match those used
		// for extraction.
		var zipBasedExtractor = new FastZip
		{
			Password = password,
			EntryEncryptionMethod = GetEncryptionMethod(),
			CompressionLevel = ICSharpCode.SharpZipLib.Zip.Compression.Deflater.CompressionLevel.BEST_SPEED
		};

		try
		{
			zipBasedExtractor.CreateZip(targetFile, sourceDirectory, recurse: true, fileFilter: string.Empty);
		}
		catch (Exception ex)
		{
			var message = $"Failed to create zip from '{sourceDirectory}'";
			_Logger.LogError(message, ex);

			return message.AsError(ex);
		}

		return new OneOf.Types.Success();
	}

	/// <summary>
	/// Shared by extraction and creation so both sides agree on AES-256.
	/// </summary>
	private static ZipEncryptionMethod GetEncryptionMethod() => ZipEncryptionMethod.AES256;
}
