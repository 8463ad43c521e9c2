/*
 * Provides the Avalonia user control as two templates, a view and its code-behind, both read from
 * the "Avalonia" resource folder. Each template records the replacement variables found in its own
 * content. The result is keyed by XamlKey and CodeBehindKey.
 */
using System;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Services.Templates;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal sealed class AvaloniaUserControl : AbstractTemplateProvider
    {
        /// <summary>
        /// These keys are public so that consumers can look up the two entries in the returned
        /// collection. XamlKey and CodeBehindKey have the same values as in WpfUserControl, so code
        /// keyed on them works for either provider.
        /// </summary>
        public const string ProviderKey = "avalonia.usercontrol";
        public const string XamlKey = "usercontrol.view";
        public const string CodeBehindKey = "usercontrol.codebehind";
        private const string _FileName = "UserControl";

        private const string _XamlFileExtension = "axaml";
        /// <summary>
        /// A compound extension without a leading dot.
        /// </summary>
        private const string _CodeBehindFileExtension = "axaml.cs";
        private const string _XamlFileResourceName = "UserControl.axaml";
        private const string _UserControlXamlCsFileName = "UserControl.axaml.cs";

        public AvaloniaUserControl(IExtendedLogger logger) : base(logger, ProviderKey)
        { }

        public override TemplateDataCollection GetTemplateData()
        {
            // Both resources are read before either is checked. If both are missing, only the xaml
            // error is logged, because the xaml check comes first and throws.
            var xamlFileContent = GetFileContent(_XamlFileResourceName);
            var codeBehindFileContent = GetFileContent(_UserControlXamlCsFileName);
            if (xamlFileContent is null)
            {
                Logger.LogError("Xaml content was null");
                throw new InvalidOperationException();
            }

            if (codeBehindFileContent is null)
            {
                Logger.LogError("Code behind content was null");
                throw new InvalidOperationException();
            }

            var codeBehind = new TemplateData { Content = codeBehindFileContent, FileExtension = _CodeBehindFileExtension };
            var codeBehindReplacementVariables = FindReplacementVariables(codeBehindFileContent);
            codeBehind.ReplacementVariables.AddRange(codeBehindReplacementVariables);

            var xaml = new TemplateData { Content = xamlFileContent, FileExtension = _XamlFileExtension };
            var xamlReplacementVariables = FindReplacementVariables(xamlFileContent);
            xaml.ReplacementVariables.AddRange(xamlReplacementVariables);


            // The code-behind template is built first, but entries are looked up by key, so build
            // order does not matter.
            return new TemplateDataCollection
            {
                [XamlKey] = xaml,
                [CodeBehindKey] = codeBehind
            };
        }

        /// <summary>
        /// Reads from the fixed "Avalonia" folder, with this type as the generic argument.
        /// </summary>
        private static string? GetFileContent(string fileName)
        {
            return GetTemplateResourceContent<AvaloniaUserControl>("Avalonia", fileName);
        }
    }
}
