/*
 * Pairs an item with the error data raised while processing it.
 */
using OneOf.Types;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.Models;
public record ErrorItem<T>(T Item, Error<ErrorData> ErrorData);
