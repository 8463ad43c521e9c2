namespace PelroVan.WPF
{
    /// <summary>
    /// A view shown as a dialog: it ends either with an accepted result or cancelled.
    /// </summary>
    public interface IDialogView<T>
    {
        event EventHandler<T> InputAccepted;

        event EventHandler InputCancelled;
    }
}
