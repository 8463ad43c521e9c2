/*
 * Base for template providers backed by one resource. The TemplateResourceData record given at
 * construction names the resource file, its folders and its output extension. GetTemplateData
 * loads that content, records the replacement variables found in it, and returns the template
 * under the single key "template".
 */
using System;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Services.Templates;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal abstract class AbstractSingleTemplateProvider : AbstractTemplateProvider
    {
        private readonly TemplateResourceData _ResourceData;
        /// <summary>
        /// The record's TemplateIdentifier becomes the provider key held by the base class.
        /// </summary>
        protected AbstractSingleTemplateProvider(IExtendedLogger logger, TemplateResourceData resourceData) : base(logger, resourceData.TemplateIdentifier) =>
            _ResourceData = resourceData;
        public override TemplateDataCollection GetTemplateData()
        {
            // The identifier is discarded here because the base class already received it in the
            // constructor.
            _ResourceData.Deconstruct(out _, out var fileName, out var folders, out var fileExtension);
            var fileContent = GetTemplateResourceContent<AbstractSingleTemplateProvider>(folders, fileName);
            // Missing content is logged with the resource name and then throws, so a template with
            // null content is never returned.
            if (fileContent is null)
            {
                Logger.LogError($"Found no content for resource: {fileName}");
                throw new InvalidOperationException();
            }
            var template = new TemplateData { Content = fileContent, FileExtension = fileExtension };
            var replacementVariables = FindReplacementVariables(fileContent);
            template.ReplacementVariables.AddRange(replacementVariables);

            return new TemplateDataCollection { ["template"] = template };
        }
    }
}
