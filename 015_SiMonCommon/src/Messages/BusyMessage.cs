namespace SiMon_Common.Messages;

/// <summary>
/// Switches a busy indicator on or off: the global one, or the local one with the given ID.
/// </summary>
public record BusyMessage(bool IsBusy, string Message = "", bool GlobalBusy = false, string LocalID = "");
