using System.Collections.Generic;
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.ReturnValues;

namespace RenreNo.WPF.ReturnValues;

[GenerateOneOf]
public partial class ModuleInformationSummaryResult : OneOfBase<Success<List<ModuleConnectionData>>, RequestTimeout,
    Cancelled, Invalid>;
