/*
 * Abstract base with no state, from which the instruction classes derive.
 */
namespace SiMon_Common.MacroEditor.Models.Instructions;

public abstract class Instruction
{
    protected Instruction()
    {
    }
}
