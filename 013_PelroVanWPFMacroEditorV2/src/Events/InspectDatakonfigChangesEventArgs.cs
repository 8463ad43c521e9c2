/*
 * Handler signatures for Datakonfig change inspection, search updates, settings flyout saves, item
 * selection, and IOElement selection and hover.
 */
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Windows;

namespace PelroVan.WPF.MacroEditorV2.Events
{
    public delegate void InspectDatakonfigChangesHandler(object sender, InspectDatakonfigChangesEventArgs e);

    public delegate void SearchHasBeenUpdatedHandler(object sender, SearchHasBeenUpdatedEventArgs e);

    public delegate void SettingsFlyoutSaveEventHandler(object sender, SettingsFlyoutSaveEventArgs e);

    public delegate void ItemSelectedEventHandler(object sender, ItemSelectedEventArgs e);

    /// <summary>
    /// The three IOElement delegates share one argument type, so a single method can be attached to
    /// selection, enter and leave alike.
    /// </summary>
    public delegate void IOElementSelectedEventHandler(object sender, IOElementEventArgs e);
    public delegate void IOElementMouseEnterEventHandler(object sender, IOElementEventArgs e);
    public delegate void IOElementMouseLeaveEventHandler(object sender, IOElementEventArgs e);
}
