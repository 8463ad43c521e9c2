using SiMon_Common.Interfaces;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Opens the tag bubble of a screen.
/// </summary>
public class OpenTagBubbleMessage(string schemaDescription, List<TagHelper> tags) : IMessage
{
    public string SchemaDescription { get; } = schemaDescription;
    public List<TagHelper> Tags { get; } = tags;
}
