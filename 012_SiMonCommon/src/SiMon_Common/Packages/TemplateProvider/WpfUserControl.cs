/*
 * Provides the WPF user control as two templates, a xaml view and its VB code-behind, both read
 * from the "Wpf" resource folder. Each template records the replacement variables found in its own
 * content. The result is keyed by XamlKey and CodeBehindKey, which have the same values as in
 * AvaloniaUserControl.
 */
using System;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Services.Templates;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal class WpfUserControl : AbstractTemplateProvider
    {
        public const string ProviderKey = "wpf.usercontrol";
        public const string XamlKey = "usercontrol.view";
        public const string CodeBehindKey = "usercontrol.codebehind";
        private const string _FileName = "UserControl";

        private const string _XamlFileExtension = "xaml";
        /// <summary>
        /// A compound extension without a leading dot.
        /// </summary>
        private const string _CodeBehindFileExtension = "xaml.vb";
        private const string _XamlFileResourceName = "UserControl.xaml";
        private const string _CodeBehindFileResourceName = "UserControl.xaml.vb";

        public WpfUserControl(IExtendedLogger logger) : base(logger, ProviderKey)
        { }

        public override TemplateDataCollection GetTemplateData()
        {
            // Both resources are read before either is checked. If both are missing, only the xaml
            // error is logged, because the xaml check throws first.
            var xamlFileContent = GetFileContent(_XamlFileResourceName);
            var codeBehindFileContent = GetFileContent(_CodeBehindFileResourceName);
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

            // Each template's variables come only from its own content, so a variable used only in
            // the view is not listed for the code-behind.
            var codeBehind = new TemplateData { Content = codeBehindFileContent, FileExtension = _CodeBehindFileExtension };
            var codeBehindReplacementVariables = FindReplacementVariables(codeBehindFileContent);
            codeBehind.ReplacementVariables.AddRange(codeBehindReplacementVariables);

            var xaml = new TemplateData { Content = xamlFileContent, FileExtension = _XamlFileExtension };
            var xamlReplacementVariables = FindReplacementVariables(xamlFileContent);
            xaml.ReplacementVariables.AddRange(xamlReplacementVariables);


            // The collection is indexed by key, so callers must use the public constants rather
            // than rely on entry order.
            return new TemplateDataCollection
            {
                [XamlKey] = xaml,
                [CodeBehindKey] = codeBehind
            };
        }

        /// <summary>
        /// Reads from the fixed "Wpf" folder, with this type as the generic argument.
        /// </summary>
        private static string? GetFileContent(string fileName)
        {
            return GetTemplateResourceContent<WpfUserControl>("Wpf", fileName);
        }
    }
}
