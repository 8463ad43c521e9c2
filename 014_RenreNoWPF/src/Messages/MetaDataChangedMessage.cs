using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// The meta data of a macro template was changed in a dialog; TrySaving asks to save the template
/// afterwards.
/// </summary>
public class MetaDataChangedMessage(object item, clsMacroTemplateMetaData metaData, bool trySaving = false) : IMessage
{
    public object Item { get; } = item;
    public clsMacroTemplateMetaData MetaData { get; } = metaData;
    public bool TrySaving { get; } = trySaving;
}
