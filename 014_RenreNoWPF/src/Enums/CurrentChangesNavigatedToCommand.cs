namespace RenreNo.WPF;

/// <summary>
/// What the current-changes view does when navigated to.
/// </summary>
public enum CurrentChangesNavigatedToCommand
{
    Undefined,
    LookupTransfer,
    LookupTransferAndReload,
}
