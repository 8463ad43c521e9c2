namespace SiMon_Common.Messages;

/// <summary>
/// A short text shown as a toast; IsError marks a failure (013 sends it for invalid input or a failed load).
/// </summary>
public record ToastMessage(bool IsError, string Message);
