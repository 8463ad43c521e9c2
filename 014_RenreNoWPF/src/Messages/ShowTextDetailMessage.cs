using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Shows a text under a name.
/// </summary>
public class ShowTextDetailMessage : IMessage
{
    public string Name { get; set; } = string.Empty;
    public string Content { get; set; } = string.Empty;
}
