/*
 * Immutable instruction naming a DK by DKSName, with its clsDataKonfig.DataKonfigTyp and an
 * optional LastValue that stays null when the caller omits it.
 */
using SiMon_Classes;

namespace SiMon_Common.MacroEditor.Models.Instructions;

public class CreateDataKonfig : Instruction
{
    public CreateDataKonfig(string dKSName, clsDataKonfig.DataKonfigTyp dataKonfigType, string? lastValue = null)
    {
        DKSName = dKSName;
        DataKonfigType = dataKonfigType;
        LastValue = lastValue;
    }

    public string DKSName { get; }

    public clsDataKonfig.DataKonfigTyp DataKonfigType { get; }

    public string? LastValue { get; }
}
