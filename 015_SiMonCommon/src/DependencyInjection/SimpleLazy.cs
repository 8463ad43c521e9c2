/*
 * Defers resolving a required service of type T from the given provider until Value is first read,
 * then keeps returning that instance.
 */
using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.DependencyInjection;

public class SimpleLazy<T> where T : class
{
    private readonly Func<T> _ValueFactory;

    private T? _Value;

    public SimpleLazy(IServiceProvider serviceProvider)
    {
        _ValueFactory = () => serviceProvider.GetRequiredService<T>();
    }

    public T Value
    {
        get
        {
            // GetRequiredService throws rather than returning null, so after the first success the
            // factory is not called again.
            _Value ??= _ValueFactory();
            return _Value;
        }
    }
}
