using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;

namespace RenreNo.WPF.ViewModels;

/// <summary>
/// Base of every view model of the tool: an observable recipient on the given messenger that is
/// told when it is navigated to.
/// </summary>
public abstract class BaseViewModel : ObservableRecipient
{
    protected BaseViewModel(IMessenger messenger) : base(messenger)
    {
    }

    /// <summary>
    /// Called when the view of this view model is shown; payload is what the navigation passed along.
    /// </summary>
    public virtual void OnNavigation(object? payload)
    {
    }
}
