/*
 * A value record that carries the number of macro occurrences found.
 */
namespace RenreNo.WPF.ReturnValues;

public record MacroOccurenceCountResult(int Count);
