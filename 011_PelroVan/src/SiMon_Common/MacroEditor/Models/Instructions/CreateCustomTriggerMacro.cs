/*
 * Immutable instruction carrying source and target DK names plus a connection ID, all set once
 * through the primary constructor.
 */
namespace SiMon_Common.MacroEditor.Models.Instructions;

public class CreateCustomTriggerMacro(string valueSourceDKName, string valueTargetDKName, string connectionID) : Instruction
{
    public string ValueSourceDKName { get; } = valueSourceDKName;
    public string ValueTargetDKName { get; } = valueTargetDKName;
    public string ConnectionID { get; } = connectionID;
}
