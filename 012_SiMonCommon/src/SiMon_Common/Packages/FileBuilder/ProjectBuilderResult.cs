using System.Collections.Generic;
using OneOf.Types;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.FileBuilder;
/// <summary>
/// Outcome of a project build. The file and error lists are never null, and HasErrors only reflects
/// whether Errors is non-empty.
/// </summary>
public class ProjectBuilderResult
{
    /// <summary>
    /// Indicates the project location (might be the simon root directory).<br/>
    /// Built files are always in sub-directories of this project location as project items
    /// as defined by the templates this builder uses.
    /// </summary>
    public string ProjectLocation { get; set; } = string.Empty;
    /// <summary>
    /// Files to be created in the project location.
    /// Paths are relative to the project location.
    /// </summary>
    public List<FileToCreate> FilesToCreate { get; } = new List<FileToCreate>();
    /// <summary>
    /// Represents the error which was produced by this operation.
    /// </summary>
    public List<Error<ErrorData>> Errors { get; } = new List<Error<ErrorData>>();

    public ProjectBuilderResult()
    {
    }

    /// <summary>
    /// Null sequences are treated as empty, so the lists stay initialized.
    /// </summary>
    public ProjectBuilderResult(string projectLocation, IEnumerable<FileToCreate>? filesToCreate = null, IEnumerable<Error<ErrorData>>? errors = null)
    {
        ProjectLocation = projectLocation;
        if (filesToCreate != null)
            FilesToCreate.AddRange(filesToCreate);
        if(errors != null) 
            Errors.AddRange(errors);
    }

    public bool HasErrors => Errors.Count > 0;
}
