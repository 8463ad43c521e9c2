using OneOf;

namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
public partial class MultipleInputTupleDialogResult: OneOfBase<List<(string Key, string Value)>, Cancelled, Invalid>
{
}
