/*
 * Holds one dashboard's title and its element view models. The constructor only stores services;
 * InitializeFromData clears the list and, for each saved element, builds a view model through
 * DashboardElementFactory, adds it and awaits its data load before the next, so elements appear in
 * saved order and load one after another.
 */
using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_ValueViewer.Controls.WPF.Services;
using SiMon_ValueViewer.Library.Models;
using SiMon_ValueViewer.Library.Services;
using SiMon_ValueViewer.Library.ViewModels.Base;

namespace SiMon_ValueViewer.Controls.WPF.ViewModels;

/// <summary>A dashboard: the elements (diagrams, meter analyses) of a saved DiagramData, built by the factory.</summary>
public class DashControlViewModel : ObservableObject
{
    private readonly IMessenger _Messenger;
    private readonly LanguageProvider _LanguageProvider;
    private readonly IDispatcherService _DispatcherService;
    private readonly clsCacheBase _Cache;
    private readonly IWebsocketSender _Sender;
    private readonly DashboardElementFactory _Factory;
    private string _Title = "";

    public DashControlViewModel(IMessenger messenger, LanguageProvider languageProvider, IDispatcherService dispatcherService, clsCacheBase cache,
                                IWebsocketSender sender, DashboardElementFactory factory, bool isReadOnly)
    {
        _Messenger = messenger;
        _LanguageProvider = languageProvider;
        _DispatcherService = dispatcherService;
        _Cache = cache;
        _Sender = sender;
        _Factory = factory;
        IsReadOnly = isReadOnly;
    }

    public bool IsReadOnly { get; }

    public string Title { get => _Title; set => SetProperty(ref _Title, value); }

    public ObservableCollection<ScottPlotViewModelBase> Elements { get; } = new();

    /// <summary>
    /// Returns to the caller at the first await, before loading ends; callers cannot await
    /// completion.
    /// </summary>
    public async void InitializeFromData(DiagramData data)
    {
        Title = data.Title;
        // Clearing first makes a repeated call replace the elements instead of appending.
        Elements.Clear();
        foreach (var elementData in data.Elements)
        {
            var element = _Factory.CreateElement(elementData, _Cache, _Sender, _Messenger, _LanguageProvider, _DispatcherService);
            // Added before loading so the view can already show the element, busy state included,
            // while its data is fetched.
            Elements.Add(element);
            // true makes each element fetch its data, not only redraw.
            await element.Regenerating(true);
        }
    }
}
