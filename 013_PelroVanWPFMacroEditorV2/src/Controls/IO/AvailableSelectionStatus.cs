namespace PelroVan.WPF.MacroEditorV2.Controls.IO
{
    /// <summary>
    /// Which IO elements may be picked next: any, or only inputs/outputs (while the other end of a line is open)
    /// </summary>
    public enum AvailableSelectionStatus
    {
        SelectAny = 0,
        SelectInput,
        SelectOutput
    }
}
