/*
 * Groups a macro name with source and target data konfig names and a connection ID. All four are
 * set once in the constructor and are read-only afterwards.
 */
namespace PelroVan.WPF.MacroEditorV2.Models;

public class DataKonfigTriggerMacro
{
    public string SourceDKName { get; }
    public string TargetDKName { get; }
    public string ConnectionID { get; }
    public string MacroName { get; }

    public DataKonfigTriggerMacro(
        string sourceDKName,
        string targetDKName,
        string connectionID,
        string macroName)
    {
        SourceDKName = sourceDKName;
        TargetDKName = targetDKName;
        ConnectionID = connectionID;
        MacroName = macroName;
    }
}
