using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.DependencyInjection;

public class LazyService<T> : Lazy<T>, IDisposable where T : class
{
    private readonly IServiceScope _Scope;

    public LazyService(IServiceScopeFactory scopeFactory)
        : this(scopeFactory.CreateScope())
    {
    }

    private LazyService(IServiceScope scope)
        : base(() =>
        {
            // Each Lazy resolves from its own new scope, so scoped services are not shared with
            // the caller's scope.
            return scope.ServiceProvider.GetRequiredService<T>();
        })
    {
        _Scope = scope;
    }

    /// <summary>
    /// The value is kept for this instance's lifetime, so its scope, and the scoped and transient
    /// services resolved from it, are released only with this instance.
    /// </summary>
    public void Dispose() => _Scope.Dispose();
}
