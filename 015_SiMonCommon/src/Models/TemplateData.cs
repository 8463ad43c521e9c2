namespace SiMon_Common.Models;

/// <summary>
/// The content of one template, its file extension and the $variables$ found in it.
/// </summary>
public class TemplateData
{
    public string Content { get; set; } = string.Empty;

    public string FileExtension { get; set; } = string.Empty;

    public List<string> ReplacementVariables { get; } = new();
}

/// <summary>
/// Templates by name.
/// </summary>
public class TemplateDataCollection : Dictionary<string, TemplateData>
{
    /// <summary>
    /// Adds every template of the other collection; a name already present throws.
    /// </summary>
    public void Add(TemplateDataCollection templates)
    {
        foreach (var (name, template) in templates)
            Add(name, template);
    }
}
