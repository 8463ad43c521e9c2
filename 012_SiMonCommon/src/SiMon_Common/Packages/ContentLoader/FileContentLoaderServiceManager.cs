namespace SiMon_Common.Packages.ContentLoader;

/// <summary>
/// The services the file content loaders share (registered as a singleton); the loaders take it
/// as their constructor argument. They need no shared service yet.
/// </summary>
public class FileContentLoaderServiceManager
{
}
