using OneOf;
using OneOf.Types;


namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
public partial class DatabaseSettingsResult : OneOfBase<Success<SiMon_Classes.clsIniOutput>, Error<ErrorData>, DaemonOffline>
{
}
