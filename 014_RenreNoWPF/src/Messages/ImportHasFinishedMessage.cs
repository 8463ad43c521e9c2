using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// An import into the cache has finished.
/// </summary>
public class ImportHasFinishedMessage : IMessage
{
}
