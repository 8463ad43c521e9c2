using OneOf;
using OneOf.Types;

namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
public partial class MultipleInputDialogResult: OneOfBase<List<string>, Cancelled, Invalid>
{
}
