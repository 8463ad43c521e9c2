/*
 * Bundles a template's identifier, resource file name, folder path parts and output extension.
 */
using System.Collections.Generic;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal record TemplateResourceData(string TemplateIdentifier, string ResourceName, List<string> ResourceFolders, string TemplateFileExtension);
}
