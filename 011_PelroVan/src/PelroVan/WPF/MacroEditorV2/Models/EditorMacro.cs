/*
 * Pairs a clsMacro with its EditorMacroType in a record with value equality.
 */
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Enums;

namespace PelroVan.WPF.MacroEditorV2.Models;

public record EditorMacro(
    clsMacro Macro,
    EditorMacroType MacroType);
