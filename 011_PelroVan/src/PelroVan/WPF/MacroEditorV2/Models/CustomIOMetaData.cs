/*
 * Observable settings for one custom input or output: name, X/Y position, angle, length
 * multiplier, line visibility and element type. The defaults are a visible Input at the origin.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Models;

public partial class CustomIOMetaData : ObservableObject
{
    [ObservableProperty] private string _Name = "";
    [ObservableProperty] private int _X = 0;
    [ObservableProperty] private int _Y = 0;
    [ObservableProperty] private int _Angle = 0;
    [ObservableProperty] private double _LengthMultiplier = 0;
    [ObservableProperty] private bool _ShowLine = true;
    [ObservableProperty] private IOElementType _IOType = IOElementType.Input;
}
