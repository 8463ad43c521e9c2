/*
 * Holds one instance of each editor flyout view model, all handed in through the constructor, and
 * exposes them only through the IFlyoutViewModel interface. Callers either enumerate the real
 * flyouts with GetAll or resolve a single one from an EditorItemFlyoutMenuType value with
 * GetFlyoutByType. The empty flyout is reachable only as the fallback of that lookup or through
 * its own property.
 */
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Services;

public class EditorItemFlyoutViewModelManagerService : IEditorItemFlyoutViewModelManagerService
{
    public EditorItemFlyoutViewModelManagerService(
        PagesFlyoutViewModel pagesFlyoutViewModel,
        UnlistedPagesFlyoutViewModel unlistedPagesFlyoutViewModel,
        VariablesFlyoutViewModel variablesFlyoutViewModel,
        FunctionsFlyoutViewModel functionsFlyoutViewModel,
        AnnotationsFlyoutViewModel annotationsFlyoutViewModel,
        ActivityInformationFlyoutViewModel activityInformationFlyoutViewModel,
        EmptyFlyoutViewModel emptyFlyoutViewModel
    )
    {
        PagesViewModel = pagesFlyoutViewModel;
        UnlistedPagesViewModel = unlistedPagesFlyoutViewModel;
        VariablesViewModel = variablesFlyoutViewModel;
        FunctionsViewModel = functionsFlyoutViewModel;
        AnnotationsViewModel = annotationsFlyoutViewModel;
        ActivityInformationViewModel = activityInformationFlyoutViewModel;
        EmptyViewModel = emptyFlyoutViewModel;
    }
    /// <summary>
    /// The properties are get-only and set once in the constructor, so every access returns the
    /// same instance for the lifetime of this service.
    /// </summary>
    public IFlyoutViewModel PagesViewModel { get; }
    public IFlyoutViewModel UnlistedPagesViewModel { get; }
    public IFlyoutViewModel VariablesViewModel { get; }
    public IFlyoutViewModel FunctionsViewModel { get; }
    public IFlyoutViewModel AnnotationsViewModel { get; }
    public IFlyoutViewModel ActivityInformationViewModel { get; }
    /// <summary>
    /// EmptyViewModel is the fallback for menu types without a mapping, and it is left out of
    /// GetAll.
    /// </summary>
    public IFlyoutViewModel EmptyViewModel { get; }

    /// <summary>
    /// As an iterator, this builds its sequence lazily on each enumeration, always with these six
    /// flyouts in this fixed order and without EmptyViewModel.
    /// </summary>
    public IEnumerable<IFlyoutViewModel> GetAll()
    {
        yield return PagesViewModel;
        yield return UnlistedPagesViewModel;
        yield return VariablesViewModel;
        yield return FunctionsViewModel;
        yield return AnnotationsViewModel;
        yield return ActivityInformationViewModel;
    }
    public IFlyoutViewModel GetFlyoutByType(EditorItemFlyoutMenuType flyoutMenuType)
    {
        // Any enum value without an arm here, including one cast from an out-of-range integer,
        // resolves to EmptyViewModel instead of throwing. A new menu type therefore needs its own
        // arm, or it quietly gets the empty flyout.
        return flyoutMenuType switch
        {
            EditorItemFlyoutMenuType.Pages => PagesViewModel,
            EditorItemFlyoutMenuType.UnlistedPages => UnlistedPagesViewModel,
            EditorItemFlyoutMenuType.Variables => VariablesViewModel,
            EditorItemFlyoutMenuType.Functions => FunctionsViewModel,
            EditorItemFlyoutMenuType.Annotations => AnnotationsViewModel,
            EditorItemFlyoutMenuType.ActivityInformation => ActivityInformationViewModel,
            _ => EmptyViewModel
        };
    }
}
