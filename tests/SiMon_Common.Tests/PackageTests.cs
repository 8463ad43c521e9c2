/*
 * Tests of the package pipeline, each with a fresh provider from Services. Services registers an
 * activity logger and one DummyCache as singletons, then adds the test's own registrations. The
 * first test runs the full path: an export container becomes a project, the project becomes a
 * .simonpackage file, the file loads back into a container, and the container goes into the cache.
 * The other tests cover dependency checks, image conflicts, skipping duplicate images, refusing a
 * lower version, adding and removing through the settings' cache, and common macro code stored
 * with null text.
 */
using Microsoft.Extensions.DependencyInjection;
using PelroVan.WPF.MacroEditorV2.Models;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Packages;
using SiMon_Common.Packages.CacheUpdate;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.PackageStorage;
using SiMon_Common.Services;
using Xunit;

public class PackageTests
{
    /// <summary>
    /// This Progress has no handler, so reports go nowhere. It only fills the progress parameters.
    /// </summary>
    private static readonly IProgress<clsDateString> _Progress = new Progress<clsDateString>();

    private static ServiceProvider Services(Action<IServiceCollection> configure)
    {
        var services = new ServiceCollection();
        services.AddSingleton<IExtendedLogger>(new ActivityLogger(new TracingActivityLogService()));
        // Tests fetch this same instance as clsCacheBase to seed the cache or inspect its
        // contents.
        services.AddSingleton<clsCacheBase>(new DummyCache());
        // Runs after the defaults, so the test's registrations come last.
        configure(services);
        return services.BuildServiceProvider();
    }

    [Fact]
    public async Task PackageCreatedFromMacroTemplateAndImageLoadsBackAndInstalls()
    {
        var root = Directory.CreateTempSubdirectory("simonroot").FullName;
        // The temp root holds an empty SiMon.sln. The same root is given as SourcePath and as
        // SimonRootDirectory.
        File.WriteAllText(Path.Combine(root, "SiMon.sln"), "");
        var target = Path.Combine(root, "export");
        const string code = "Dim answer As Integer = 42\nCache.LogInfo(answer.ToString())";

        using var provider = Services(s => s.EnablePackageFileCreation(new ExportToPackageFileSettings { SourcePath = root, TargetPath = target })
                                            .EnablePackageInstallation());
        var export = new PackageExportContainer();
        export.SetPackageName("demo");
        export.SetPackageVersion("1.2");
        export.MacroTemplates.Add(new PackageItem<clsMacroVorlage>(new clsMacroVorlage { sName = "Answer", MacroText = code }, ExportItemOptions.Default));
        export.Images.Add(new clsBilder { Orgname = "logo.png", Binary = [1, 2, 3] });
        var created = await provider.GetRequiredService<IPackageProjectCreator>()
            .Create(export, new ProjectBuilderArguments { PackageName = "demo", SimonRootDirectory = root });
        // IsT0 is the success case. On failure, the message joins the Value.Message of each error
        // in AsT1.
        Assert.True(created.IsT0, created.IsT1 ? string.Join("; ", created.AsT1.Select(x => x.Value.Message)) : "");

        Assert.True(provider.GetRequiredService<IPackageFileCreator>().CreateAllPackages());
        // Exactly one .simonpackage file must appear in the export directory.
        var packageFile = Assert.Single(Directory.GetFiles(target, "*.simonpackage"));

        var loaded = await provider.GetRequiredService<IPackageFileContentLoader>().LoadContent(packageFile, _Progress);
        // AsT0 is read without checking, so the test assumes the load succeeded.
        var container = loaded.AsT0;
        Assert.Equal("demo", container.PackageName);
        var template = Assert.Single(container.MacroTemplates).Result;
        Assert.Equal("Answer", template.sName);
        // The macro was written with \n but is compared after splitting on Environment.NewLine. So
        // the loaded text must use the platform's line ends once trailing whitespace is trimmed.
        Assert.Equal(code.Split('\n'), template.MacroText.TrimEnd().Split(Environment.NewLine));
        Assert.Equal("logo.png", Assert.Single(container.Images).Result.Orgname);

        // Installed into the cache, the image is found under its own name.
        var cache = provider.GetRequiredService<clsCacheBase>();
        // The singleton cache is passed as CacheInstance. The image must then be found by Orgname
        // with its bytes unchanged.
        await provider.GetRequiredService<ICacheUpdateService>().UpdateCache(container, new CacheUpdateSettings { CacheInstance = cache, PackageInfo = container.PackageInfo });
        Assert.Equal([1, 2, 3], Assert.Single(cache.CachedImages, x => x.Orgname == "logo.png").Binary);
        Directory.Delete(root, true);
    }

    [Fact]
    public void DependencyCheckerReportsADependencyThePackageLacks()
    {
        using var provider = Services(s => s.EnablePackageInstallation());
        var checker = provider.GetRequiredService<IPackageDependencyChecker>();
        var info = new clsPaketBeschreibung { PaketName = "demo", Version = "1.0" };
        // The package needs base 2.0, while base 1.0 is installed.
        info.dependencies.Add(new PMdependencyEntry { package = "base", version = "2.0" });
        var installed = new List<InstalledPackage> { new() { PackageName = "base", Version = new Version(1, 0) } };

        var result = checker.CheckForMissingDependencies(installed, info, _Progress);

        // The T0 case lists missing dependencies; here it must hold only base.
        var missing = Assert.Single(result.AsT0);
        Assert.Equal("base", missing.PackageName);
        // Raising the installed base to 2.1 meets the 2.0 requirement, so the result turns to the
        // T1 case.
        installed[0].Version = new Version(2, 1);
        Assert.True(checker.CheckForMissingDependencies(installed, info, _Progress).IsT1);
    }

    [Fact]
    public async Task ImageUpdaterFindsAConflictBetweenInstalledAndIncomingImage()
    {
        using var provider = Services(s => s.EnablePackageInstallation());
        var cache = provider.GetRequiredService<clsCacheBase>();
        cache.CachedImages.Add(new clsBilder { Orgname = "logo.png", Binary = [1, 2, 3] });
        // ActivatorUtilities constructs the updater directly and takes its constructor arguments
        // from the provider.
        var updater = ActivatorUtilities.CreateInstance<ImageCacheUpdater>(provider);
        var settings = new CacheUpdateSettings { CacheInstance = cache, PackageInfo = new clsPaketBeschreibung() };

        var same = await updater.CheckForConflicts([new(new PMimageEntry(), new clsBilder { Orgname = "logo.png", Binary = [1, 2, 3] })], settings);
        var other = await updater.CheckForConflicts([new(new PMimageEntry(), new clsBilder { Orgname = "logo.png", Binary = [9] })], settings);

        // An image with the same name and the same bytes is no conflict. The same name with other
        // bytes must give exactly one DuplicateImageIdentifier.
        Assert.Empty(same);
        Assert.IsType<DuplicateImageIdentifier>(Assert.Single(other));
    }

    [Fact]
    public async Task LoaderRefusesAnOlderVersionOfAnInstalledPackage()
    {
        using var provider = Services(s => s.AddPackageStorage<MemoryPackageStorageProvider>().EnablePackageInstallation());
        var storage = provider.GetRequiredService<IPackageStorageProvider>();
        // Version 2.0 of demo is recorded in the memory storage before an attempt to load 1.0.
        await storage.AddOrUpdatePackage(new InstalledPackage { PackageName = "demo", Version = new Version(2, 0), InstallInfo = new clsPaketBeschreibung { PaketName = "demo", Version = "2.0" } });

        var loaded = await provider.GetRequiredService<IPackageLoader>()
            .LoadPackage(new PackageImportContainer(new clsPaketBeschreibung { PaketName = "demo", Version = "1.0" }), _Progress);

        // LoadPackage must return false for the lower 1.0, and storage must still hold only 2.0.
        Assert.False(loaded);
        Assert.Equal(new Version(2, 0), Assert.Single((await storage.GetInstalledPackages()).AsT0).Version);
    }

    [Fact]
    public async Task ImageUpdaterSkipsAnImageTheCacheAlreadyHolds()
    {
        using var provider = Services(s => s.EnablePackageInstallation());
        var cache = provider.GetRequiredService<clsCacheBase>();
        cache.CachedImages.Add(new clsBilder { Orgname = "logo.png", Binary = [1, 2, 3] });
        var container = new PackageImportContainer(new clsPaketBeschreibung { PaketName = "demo", Version = "1.0" });
        container.Images.Add(new(new PMimageEntry(), new clsBilder { Orgname = "logo.png", Binary = [1, 2, 3] }));

        await provider.GetRequiredService<ICacheUpdateService>().UpdateCache(container, new CacheUpdateSettings { CacheInstance = cache, PackageInfo = container.PackageInfo });

        // The incoming image equals the cached one in name and bytes, so the cache must still hold
        // a single image.
        Assert.Single(cache.CachedImages);
    }

    [Fact]
    public async Task ImageAddedAndRemovedThroughTheSettingsCacheLeavesIt()
    {
        using var provider = Services(s => s.EnablePackageInstallation());
        // A separate DummyCache, not the singleton, is passed as CacheInstance, so Add and Remove
        // must act on the settings' cache.
        var own = new DummyCache();
        var updater = ActivatorUtilities.CreateInstance<ImageCacheUpdater>(provider);
        var settings = new CacheUpdateSettings { CacheInstance = own, PackageInfo = new clsPaketBeschreibung() };

        await updater.Add(new LoadingResult<PMimageEntry, clsBilder>(new PMimageEntry { sname = "logo.png" }, new clsBilder { Orgname = "logo.png", Binary = [1] }), settings);
        Assert.Single(own.CachedImages);
        // The entry carries only sname, equal to the added image's Orgname. One removed item and
        // an empty cache are expected.
        var removed = await updater.Remove(new PMimageEntry { sname = "logo.png" }, settings);

        Assert.Single(removed.RemovedItems);
        Assert.Empty(own.CachedImages);
    }

    [Fact]
    public async Task CommonMacroCodeUpdaterCopesWithMacroStorageWithoutText()
    {
        using var provider = Services(s => s.EnablePackageInstallation());
        var cache = provider.GetRequiredService<clsCacheBase>();
        // The stored macro code record starts with WERTTEXT null. Remove and then Add must both
        // cope with that.
        var storage = new clsXNSystem { BEZ = "macrocode", WERTTEXT = null };
        cache.CachedXNSystem.Add(storage);
        var updater = ActivatorUtilities.CreateInstance<CommonMacroCodeCacheUpdater>(provider);
        var settings = new CacheUpdateSettings { CacheInstance = cache, PackageInfo = new clsPaketBeschreibung { PaketName = "demo" }, Progress = _Progress };

        await updater.Remove(new PMallgMacroCodeEntry(), settings);
        await updater.Add(new LoadingResult<PMallgMacroCodeEntry, clsCommonMacroCode>(new PMallgMacroCodeEntry(), new clsCommonMacroCode { Code = "Dim x = 1" }), settings);

        // After Add, the stored text must contain a #Region named after the package, here demo.
        Assert.Contains("#Region \"demo\"", storage.WERTTEXT);
    }
}
