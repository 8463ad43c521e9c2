/*
 * Status-bar control that shows a WebsocketStatusViewModel's connection text and raises
 * ShowMoreInformation when the left button is released over the text. CleanUp unsubscribes the
 * view model from its socket, drops messenger registrations made for this view and detaches the
 * bindings.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.ViewModels;

namespace PelroVan.WPF.Views;

/// <summary>Shows the connection state text; a click raises <see cref="ShowMoreInformation"/>.</summary>
public class WebsocketStatusView : UserControl
{
    private readonly WebsocketStatusViewModel _ViewModel;
    private readonly IMessenger _Messenger;

    public event EventHandler ShowMoreInformation;

    public WebsocketStatusView(WebsocketStatusViewModel viewModel, IMessenger messenger)
    {
        _ViewModel = viewModel;
        _Messenger = messenger;
        DataContext = viewModel;
        var text = new TextBlock { Margin = new Thickness(5, 0, 5, 0), VerticalAlignment = VerticalAlignment.Center, Cursor = Cursors.Hand };
        text.SetBinding(TextBlock.TextProperty, new Binding(nameof(WebsocketStatusViewModel.ConnectionText)));
        // The event carries no data, so its handlers decide what more to show.
        text.MouseLeftButtonUp += (s, e) => ShowMoreInformation?.Invoke(this, EventArgs.Empty);
        Content = text;
    }

    public void CleanUp()
    {
        _ViewModel.CleanUp();
        // Removes every messenger registration whose recipient is this view.
        _Messenger.UnregisterAll(this);
        DataContext = null;
    }
}
