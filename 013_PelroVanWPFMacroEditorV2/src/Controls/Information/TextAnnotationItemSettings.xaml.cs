/*
 * Edits the font size, bold flag and colors of one TextAnnotationItem in a flyout. It holds
 * pending values in its own properties until SaveChanges writes them back through the
 * EditorItemCache. The constructor copies the item's current values and only then subscribes to
 * PropertyChanged, so each later change is passed to SetUnsaved under the property's name.
 * SaveChanges checks those names in _UnsavedProperties, pushes just the matching values to the
 * cache, and reports the item-side property names through OnItemSaved. Color buttons go through a
 * dialog service, while preset buttons set several values at once and save immediately.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using MahApps.Metro.IconPacks;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.Models;
using SiMon_Common.ReturnValues;
using SiMon_Common.Interfaces.Services;

namespace PelroVan.WPF.MacroEditorV2.Controls.Information;

/// <summary>
/// Interaction logic for TextAnnotationItemSettings.xaml
/// </summary>
public partial class TextAnnotationItemSettings : EditorItemSettingsBase
{
    /// <summary>
    /// Every save goes through this cache rather than writing onto _AnnotationItem directly.
    /// </summary>
    private readonly EditorItemCache _ItemCache;
    private readonly TextAnnotationItem _AnnotationItem;
    private readonly ISimonDialogService _DialogService;
    
    #region Settings Properties

    /// <summary>
    /// These initializers are overwritten by the constructor with the item's own values.
    /// </summary>
    private double _AnnotationFontSize = 12;
    private bool _IsTextBold;
    private Color? _BackgroundColor = TextAnnotationItem._LightGreyColor;
    private Color? _ForegroundColor = Colors.Black;

    #endregion Settings Properties

    public TextAnnotationItemSettings(EditorItemCache itemCache, ISimonDialogService dialogService, TextAnnotationItem item)
    {
        InitializeComponent();
        _ItemCache = itemCache;
        _DialogService = dialogService;
        _AnnotationItem = item;

        AnnotationFontSize = item.AnnotationFontSize;
        BackgroundColor = item.IdleTextBackgroundBrush.Color;
        ForegroundColor = item.IdleTextForegroundBrush.Color;
        // Bold is found by comparing weights, so any weight other than Bold, such as SemiBold,
        // loads as not bold.
        IsTextBold = item.AnnotationFontWeight == FontWeights.Bold;

        // Subscribing last keeps the values loaded above from being marked unsaved. Any change
        // after this point, whether from a binding, the color dialog or a preset button, is
        // recorded.
        PropertyChanged += TextAnnotationItemSettings_PropertyChanged;
    }

    #region Change Color Buttons

    public IAsyncRelayCommand ChangeForegroundColorCommand => new AsyncRelayCommand(ChangeForegroundColor);
    public IAsyncRelayCommand ChangeBackgroundColorCommand => new AsyncRelayCommand(ChangeBackgroundColor);

    private async Task ChangeForegroundColor()
    {
        // A null color falls back to black, so the dialog always opens with a concrete preset.
        // SaveChanges uses the same fallback.
        var presetColor = ForegroundColor ?? Colors.Black;
        var resultColor = await OpenColorPickerDialog(presetColor);

        // Null means the dialog was cancelled or returned no valid color. A toast has already
        // reported it, so the pending color stays as it was.
        if (resultColor is not null)
            ForegroundColor = resultColor;
    }

    private async Task ChangeBackgroundColor()
    {
        var presetColor = BackgroundColor ?? TextAnnotationItem._LightGreyColor;
        var resultColor = await OpenColorPickerDialog(presetColor);

        if(resultColor is not null)
            BackgroundColor = resultColor;
    }

    /// <summary>
    /// Returns the picked color, or null after showing a toast when the dialog is cancelled or its
    /// result is invalid.
    /// </summary>
    private async Task<Color?> OpenColorPickerDialog(Color color)
    {
        Color? selectedColor = null;
        bool wasInvalid = false;
        bool wasCancelled = false;

        var windowsDialogColor = new WindowsDialogColor(color);
        var colorResult = await _DialogService.SendColorSelectionRequest(windowsDialogColor, "Please select color", "Select color");

        // The three handlers take the result cases in order: success, cancelled, invalid. On
        // success, the A, R, G and B channels are copied into a WPF Color, so alpha is kept.
        colorResult.Switch(
            success => { selectedColor = Color.FromArgb(success.A, success.R, success.G, success.B); },
            _ => { wasCancelled = true; },
            _ => { wasInvalid = true; }
        );
        
        if (wasCancelled)
        {
            SendDialogCancelledToast();
            return null;
        }

        if (wasInvalid || selectedColor is null)
        {
            RaiseToastMessage("Selected color was null");
            return null;
        }

        return selectedColor;
    }

    private void TextAnnotationItemSettings_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        _ = sender;
        // Only the property name matters here, because SaveChanges later checks these same names
        // in _UnsavedProperties.
        SetUnsaved(e.PropertyName);
    }

    #endregion Change Color Buttons

    #region Settings Properties

    public double AnnotationFontSize
    {
        get => _AnnotationFontSize;
        set => SetProperty(ref _AnnotationFontSize, value);
    }

    public bool IsTextBold
    {
        get => _IsTextBold;
        set => SetProperty(ref _IsTextBold, value);
    }

    public Color? BackgroundColor
    {
        get => _BackgroundColor;
        set => SetProperty(ref _BackgroundColor, value);
    }

    public Color? ForegroundColor
    {
        get => _ForegroundColor;
        set => SetProperty(ref _ForegroundColor, value);
    }

    #endregion Settings Properties

    #region Flyout Buttons

    /// <summary>
    /// Resets to defaults and saves at once, so the item reverts without a second click.
    /// </summary>
    private void Reset_Button_Click(object sender, RoutedEventArgs e)
    {
        SetDefaultValues();
        SaveChanges();
    }
    private void SaveChanges_Button_Click(object sender, RoutedEventArgs e)
    {
        SaveChanges();
    }

    private void SaveChanges()
    {
        var item = _AnnotationItem;

        if (item is null)
            return;

        // A click with nothing pending shows a toast and leaves the cache untouched.
        if (!HasUnsavedChanges)
        {
            RaiseToastMessage("No changes to save");
            return;
        }

        // Names are collected as the item knows them, for example AnnotationFontWeight rather than
        // IsTextBold, and this list is what OnItemSaved receives.
        var affectedProperties = new List<string>();

        if (_UnsavedProperties.Contains(nameof(AnnotationFontSize)))
        {
            _ItemCache.UpdateAnnotationFontSize(item, AnnotationFontSize);
            affectedProperties.Add(nameof(AnnotationFontSize));
        }

        if (_UnsavedProperties.Contains(nameof(IsTextBold)))
        {
            // Example: IsTextBold true passes FontWeights.Bold to the cache and adds
            // "AnnotationFontWeight", while false passes FontWeights.Normal.
            var fontWeight = IsTextBold ? FontWeights.Bold : FontWeights.Normal;
            _ItemCache.UpdateAnnotationFontWeight(item, fontWeight);
            affectedProperties.Add(nameof(TextAnnotationItem.AnnotationFontWeight));
        }

        if (_UnsavedProperties.Contains(nameof(BackgroundColor)))
        {
            // A null background is saved as the light grey default rather than skipped.
            var color = BackgroundColor ?? TextAnnotationItem._LightGreyColor;
            _ItemCache.UpdateAnnotationBackgroundColor(item, color);
            affectedProperties.Add(nameof(TextAnnotationItem.IdleTextBackgroundBrush));
        }

        if (_UnsavedProperties.Contains(nameof(ForegroundColor)))
        {
            var color = ForegroundColor ?? Colors.Black;
            _ItemCache.UpdateAnnotationForegroundColor(item, color);
            affectedProperties.Add(nameof(TextAnnotationItem.IdleTextForegroundBrush));
        }

        // The flag is cleared before OnItemSaved runs, so code reacting to the save already finds
        // it false.
        HasUnsavedChanges = false;
        OnItemSaved(item, affectedProperties);
    }

    /// <summary>
    /// Resets the colors and the size, while IsTextBold keeps its current value.
    /// </summary>
    private void SetDefaultValues()
    {
        BackgroundColor = TextAnnotationItem._LightGreyColor;
        ForegroundColor = Colors.Black;

        AnnotationFontSize = 12;
    }

    private void CloseFlyout_Button_Click(object sender, RoutedEventArgs e)
    {
        RaiseCloseRequest();
    }

    private void SendDialogCancelledToast()
    {
        RaiseToastMessage("Dialog cancelled");
    }

    #endregion Flyout Buttons

    #region Prepared Property Buttons

    /// <summary>
    /// Each preset assigns all four values and saves immediately, so only the properties recorded
    /// as unsaved reach the cache. The header preset uses size 20 with bold text.
    /// </summary>
    private void SetHeaderProperties_Button_Click(object sender, RoutedEventArgs e)
    {
        BackgroundColor = TextAnnotationItem._LightGreyColor;
        ForegroundColor = Colors.Black;

        AnnotationFontSize = 20;
        IsTextBold = true;

        SaveChanges();
    }

    private void SetImportantProperties_Button_Click(object sender, RoutedEventArgs e)
    {
        // Differs from the regular preset in its indian red background and bold text.
        BackgroundColor = Colors.IndianRed;
        ForegroundColor = Colors.Black;

        AnnotationFontSize = 12;
        IsTextBold = true;

        SaveChanges();
    }

    private void SetRegularProperties_Button_Click(object sender, RoutedEventArgs e)
    {
        BackgroundColor = TextAnnotationItem._LightGreyColor;
        ForegroundColor = Colors.Black;

        AnnotationFontSize = 12;
        IsTextBold = false;

        SaveChanges();
    }

    private void SetTodoProperties_Button_Click(object sender, RoutedEventArgs e)
    {
        // This preset and the next keep size 12 and normal weight, differing from the regular
        // preset only in background color.
        BackgroundColor = Colors.CadetBlue;
        ForegroundColor = Colors.Black;

        AnnotationFontSize = 12;
        IsTextBold = false;

        SaveChanges();
    }

    private void SetProgrammerAdviceProperties_Button_Click(object sender, RoutedEventArgs e)
    {
        BackgroundColor = Colors.Orange;
        ForegroundColor = Colors.Black;

        AnnotationFontSize = 12;
        IsTextBold = false;

        SaveChanges();
    }

    #endregion Prepared Property Buttons
}
