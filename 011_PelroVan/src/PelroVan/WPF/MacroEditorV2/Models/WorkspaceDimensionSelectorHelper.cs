/*
 * Pairs a workspace dimension mode with display text for choosing it.
 */
using PelroVan.WPF.MacroEditorV2.Enums;

namespace PelroVan.WPF.MacroEditorV2.Models;

public class WorkspaceDimensionSelectorHelper
{
  public WorkspaceDimensionSelectorHelper(WorkspaceDimensionMode mode,
    string header = "",
    string description = "")
  {
    Mode = mode;
    // A null, empty or whitespace header or description falls back to mode.ToString().
    Header = string.IsNullOrWhiteSpace(header) ? mode.ToString() : header;
    Description = string.IsNullOrWhiteSpace(description) ? mode.ToString() : description;
  }

  public WorkspaceDimensionMode Mode { get; }
  public string Header { get; }
  public string Description { get; }
}
