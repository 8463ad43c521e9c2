/*
 * Holds a class name, file name, path and file text as read-only values, set once by the
 * constructor and never checked or changed afterwards.
 */
namespace RenreNo.WPF.Models
{
    public class CommonMacroCodeItem
    {

        public string ClassName { get; }
        public string FileName { get; }

        public string FilePath { get; }

        public string FileContent { get; }

        public CommonMacroCodeItem(string className, string fileName, string filePath, string fileContent)
        {
            ClassName = className;
            FileName = fileName;
            FilePath = filePath;
            FileContent = fileContent;
        }

    }

}
