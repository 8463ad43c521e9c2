using OneOf;
using OneOf.Types;
using SiMon_Common.ReturnValues;

namespace RenreNo.WPF.ReturnValues;

[GenerateOneOf]
public partial class ModuleDataRequestResult : OneOfBase<Success<object>, RequestTimeout, Cancelled, Invalid>;
