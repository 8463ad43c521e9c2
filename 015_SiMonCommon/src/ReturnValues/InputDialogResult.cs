using OneOf;
using OneOf.Types;

namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
public partial class InputDialogResult: OneOfBase<string, Cancelled, Invalid>
{
}
