using OneOf;
using OneOf.Types;
using SiMon_Common.ReturnValues;

namespace RenreNo.WPF.ReturnValues;

[GenerateOneOf]
public partial class ModuleCommandRequestResult : OneOfBase<Success, RequestTimeout, Cancelled, Invalid>;
