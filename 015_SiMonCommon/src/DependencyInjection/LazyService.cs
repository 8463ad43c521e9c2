using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.DependencyInjection;

public class LazyService<T> : Lazy<T> where T : class
{
    public LazyService(IServiceScopeFactory scopeFactory)
        : base(() =>
        {
            // Each Lazy resolves from its own new scope, so scoped services are not shared with
            // the caller's scope.
            var scope = scopeFactory.CreateScope();
            return scope.ServiceProvider.GetRequiredService<T>();
        })
    {
    }
}
