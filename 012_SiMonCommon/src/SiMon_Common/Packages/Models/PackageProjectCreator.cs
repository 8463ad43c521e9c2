/*
 * Turns package export data into project files in two stages: a factory supplies the sub-project
 * builders for the data and options, each builder produces errors and files to create, and only
 * when no builder reported an error are all the files handed to the file creator service. The file
 * service's exceptions are turned into an error result, while exceptions from the builders or the
 * factory reach the caller.
 */
namespace SiMon_Common.Packages.Models;

using System.Threading.Tasks;
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.Packages.ProjectBuilder;
using SiMon_Common.Packages.Services;
using SiMon_Common.ReturnValues;

public class PackageProjectCreator : IPackageProjectCreator
{
    private readonly IFileCreatorService _FileCreatorService;
    private readonly IPackageSubProjectBuilderFactory _BuilderFactory;
    private readonly IExtendedLogger _Logger;

    public PackageProjectCreator(IPackageSubProjectBuilderFactory builderFactory, IFileCreatorService fileCreator, IExtendedLogger logger)
    {
        _BuilderFactory = builderFactory;
        _FileCreatorService = fileCreator;
        _Logger = logger;
    }



    /// <summary>
    /// The builder results are a list built before this point, so enumerating the errors twice for
    /// Any and ToList does not run the builders again.
    /// </summary>
    public async Task<PackageCreatorResults> Create(PackageExportContainer packageData, ProjectBuilderArguments options)
    {
        var builderResults = BuildProjects(packageData, options);


        var errors = builderResults.SelectMany(x => x.Errors);



        var anyErrors = errors.Any();
        // One failing builder stops every file from being written, including the files of builders
        // that succeeded.
        if (anyErrors)
        {
            var listOfErrors = errors.ToList();
            return listOfErrors;
        }

        var filesToCreate = builderResults.SelectMany(x => x.FilesToCreate);

        // Only the dry-run, overwrite, conflict and cancellation settings pass to the file
        // service.
        var fileCreateOptions = new FileCreateOptions()
        {
            DryRun = options.DryRun,
            OverwriteExistingFiles = options.OverwriteExistingFiles,
            StopOnFirstConflict = options.StopOnFirstConflict,
            Token = options.Token,
        };

        try
        {
            var creationResult = await _FileCreatorService.CreateFiles(filesToCreate, fileCreateOptions);
            return creationResult;
        }
        catch (Exception e)
        {
            // Any exception from creating files becomes an error list with a fixed message and the
            // exception attached, rather than propagating.
            return "Error while trying to create files".AsErrorList(e);
        }
    }

    private List<ProjectBuilderResult> BuildProjects(PackageExportContainer packageData,
        ProjectBuilderArguments options)
    {
        // Builders run one at a time in the order the factory returns them, outside the try block.
        var subProjectBuilders = _BuilderFactory.GetBuilders(packageData, options);
        var builderResults = new List<ProjectBuilderResult>();
        foreach (var builder in subProjectBuilders)
        {
            var result = builder.Build();
            builderResults.Add(result);
        }
        return builderResults;
    }
}
