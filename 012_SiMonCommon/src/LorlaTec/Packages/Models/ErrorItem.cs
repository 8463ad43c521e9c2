using OneOf.Types;
using LorlaTec.ReturnValues;

namespace LorlaTec.Packages.Models;
/// <summary>
/// Pairs a failed item with the error it produced.
/// </summary>
public record ErrorItem<T>(T Item, Error<ErrorData> ErrorData);
