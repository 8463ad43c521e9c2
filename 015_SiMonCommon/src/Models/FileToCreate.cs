/*
 * Describes one file to be written: where it goes, its name and extension, and its text or binary
 * content. The two content setters keep DataType in step with the content they store, and they
 * return the same object for fluent setup.
 */
namespace SiMon_Common.Models
{
    using System;
    using System.Collections.Generic;
    using System.IO;

    public class FileToCreate
    {
        public required string Location { get; set; }
        public required string FileName { get; set; }
        public required string FileExtension { get; set; }

        public FileToCreate SetContent(string content)
        {
            // ByteContent is left as it was, so a file that once held bytes keeps them after
            // switching to text; DataType shows which one is in use.
            TextContent = content;
            DataType = FileDataType.Text;
            return this;
        }

        public FileToCreate SetContent(byte[] content)
        {
            ByteContent = content;
            DataType = FileDataType.Binary;
            return this;
        }

        // members with getters
        public string FileNameWithExtension => $"{FileName}.{FileExtension}";
        /// <summary>
        /// For example, Location "out", FileName "report" and FileExtension "txt" give
        /// "out/report.txt" on Unix. An empty extension still adds the dot, giving "report.".
        /// </summary>
        public string FullFileLocation => Path.Combine(Location, FileNameWithExtension);

        // members automatically managed based on other input
        public string TextContent { get; private set; } = string.Empty;
        public byte[] ByteContent { get; private set; } = Array.Empty<byte>();

        // Optional parameters
        public FileDataType DataType { get; set; } = FileDataType.Text;
        public string FileContentType { get; set; } = string.Empty;

        // Members with default values
        public List<Tag> FileTags { get; } = new();

        public enum FileDataType
        {
            Text,
            Binary
        }
    }
}
