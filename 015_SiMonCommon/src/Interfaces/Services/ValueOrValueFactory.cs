namespace SiMon_Common.Interfaces.Services;

using OneOf;

[GenerateOneOf]
public partial class ValueOrValueFactory<T> : OneOfBase<T, Func<T>>
{
}
