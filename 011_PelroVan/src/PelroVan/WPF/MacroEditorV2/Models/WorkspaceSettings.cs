/*
 * Plain settings for the editor workspace: size and its mode, tooltip, snapping and smart-line
 * toggles, and path mode. It has no defaults beyond the type defaults.
 */
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Pathfinding;

namespace PelroVan.WPF.MacroEditorV2.Models;

public class WorkspaceSettings
{
  public double DimensionWidth { get; set; }
  public double DimensionHeight { get; set; }
  public WorkspaceDimensionMode DimensionMode { get; set; }
  public bool AlwaysDisplayToolTipForLongDataKonfigSNames { get; set; }
  public bool EnableSnapping { get; set; }
  public bool UseSmartLines { get; set; }
  public PathMode PathMode { get; set; }
}
