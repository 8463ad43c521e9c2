namespace SiMon_Common.Messages;

/// <summary>
/// Carries no data; sent after XAML resources were saved, so the global resources are loaded again.
/// </summary>
public record ResourcesHaveBeenSavedMessage;
