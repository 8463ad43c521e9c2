/*
 * Holds one XAML file's name without and with its extension, its path and its text, all read-only
 * and assigned only through the constructor without validation.
 */
namespace RenreNo.WPF.Models
{

    public class XamlStyleItem
    {

        public string XamlFileName { get; }
        public string XamlFileNameWithExtension { get; }

        public string XamlFilePath { get; }

        public string XamlFileContent { get; }

        public XamlStyleItem(string xamlFileName, string xamlFileNameWithExtension, string xamlFilePath, string xamlFileContent)
        {
            XamlFileName = xamlFileName;
            XamlFileNameWithExtension = xamlFileNameWithExtension;
            XamlFilePath = xamlFilePath;
            XamlFileContent = xamlFileContent;
        }

    }

}
