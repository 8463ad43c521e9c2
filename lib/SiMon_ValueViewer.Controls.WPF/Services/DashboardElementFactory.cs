/*
 * Picks the view-model type for one saved dashboard element and fills it from the saved data. An
 * element with one or more MeterElements becomes a meter analysis, any other a value diagram; the
 * caller gets the shared base type and triggers loading through it.
 */
using CommunityToolkit.Mvvm.Messaging;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_ValueViewer.Controls.WPF.ViewModels;
using SiMon_ValueViewer.Library.Models;
using SiMon_ValueViewer.Library.Services;
using SiMon_ValueViewer.Library.ViewModels;
using SiMon_ValueViewer.Library.ViewModels.Base;

namespace SiMon_ValueViewer.Controls.WPF.Services;

/// <summary>Makes the view model of one dashboard element: a meter analysis when it has meters, else a diagram.</summary>
public class DashboardElementFactory
{
    public ScottPlotViewModelBase CreateElement(DiagramData data, clsCacheBase cache, IWebsocketSender sender, IMessenger messenger,
                                                LanguageProvider languageProvider, IDispatcherService dispatcherService)
    {
        if (data.MeterElements.Count > 0)
        {
            var meterVM = new MeterAnalasysControlViewModel(messenger, cache, sender, languageProvider, dispatcherService, null);
            meterVM.InitializeFromData(data);
            return meterVM;
        }
        // The diagram view model takes the data in its constructor and again in
        // InitializeFromData.
        var diagramVM = new ScottPlotControlViewModel(cache, sender, messenger, languageProvider, dispatcherService, null, data);
        diagramVM.InitializeFromData(data);
        return diagramVM;
    }
}
