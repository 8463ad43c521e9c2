using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    /// <summary>
    /// Base class for messages which track the current selection
    /// in the item preview overlay.
    /// </summary>
    public abstract class PreviewItemSelectedMessage
    {
    }

    /// <summary>
    /// Sent when the current preview item in the item preview overlay changed.
    /// And it's type is <see cref="clsDataKonfig"/>
    /// </summary>
    public class DatakonfigPreviewItemSelectedMessage : PreviewItemSelectedMessage
    {
        /// <summary>
        /// Null when the preview selection holds no data configuration.
        /// </summary>
        public clsDataKonfig? Datakonfig { get; }

        /// <summary>
        /// Defaults to false, so receivers allow editing unless the sender says otherwise.
        /// </summary>
        public bool IsReadOnly { get; }

        public DatakonfigPreviewItemSelectedMessage(clsDataKonfig? item, bool isReadOnly = false)
        {
            Datakonfig = item;
            IsReadOnly = isReadOnly;
        }
    }

    /// <summary>
    /// Sent when the current preview item in the item preview overlay changed.
    /// And it's type is <see cref="List{clsDataKonfig}"/>
    /// </summary>
    public class DatakonfigsPreviewItemSelectedMessage : PreviewItemSelectedMessage
    {
        /// <summary>
        /// Stores the caller's list itself, so later changes by the sender are visible to
        /// receivers.
        /// </summary>
        public List<clsDataKonfig> Datakonfigs { get; }

        public bool IsReadOnly { get; }

        public DatakonfigsPreviewItemSelectedMessage(List<clsDataKonfig> items, bool isReadOnly = false)
        {
            Datakonfigs = items;
            IsReadOnly = isReadOnly;
        }
    }

   /// <summary>
   /// Sent when the current preview item in the item preview overlay changed.
   /// And it's type is <see cref="clsMacroVorlage"/>
   /// </summary>
    public class MacroTemplatePreviewItemSelectedMessage : PreviewItemSelectedMessage
    {
        public clsMacroVorlage Template { get; }

        /// <summary>
        /// Never assigned by the constructor, so this is always false.
        /// </summary>
        public bool IsReadOnly { get; }

        public MacroTemplatePreviewItemSelectedMessage(clsMacroVorlage item)
        {
            Template = item;
        }
    }

    /// <summary>
    /// Sent when the current preview item in the item preview overlay changed
    /// to a text annotation.
    /// </summary>
    public class TextAnnotationPreviewItemSelectedMessage : PreviewItemSelectedMessage
    {

        /// <summary>
        /// Carries no data; its type alone tells receivers a text annotation is selected.
        /// </summary>
        public TextAnnotationPreviewItemSelectedMessage()
        {
        }
    }
}
