/*
 * Immutable instruction holding source and target DK names and a connection ID. It carries the
 * same three values as CreateCustomTriggerMacro but is a separate Instruction type.
 */
namespace SiMon_Common.MacroEditor.Models.Instructions;

public class CreateFormulaForDKValueChange : Instruction
{
    public string ValueSourceDKName { get; }
    public string ValueTargetDKName { get; }
    public string ConnectionID { get; }

    public CreateFormulaForDKValueChange(string valueSourceDKName, string valueTargetDKName, string connectionID)
    {
        ValueTargetDKName = valueTargetDKName;
        ValueSourceDKName = valueSourceDKName;
        ConnectionID = connectionID;
    }
}
