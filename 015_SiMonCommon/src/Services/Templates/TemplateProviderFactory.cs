/*
 * Picks a template provider by key, returning the first registered provider whose AppliesTo
 * accepts the key, or null when none does.
 */
using SiMon_Common.Interfaces.Templates;

namespace SiMon_Common.Services.Templates;

public class TemplateProviderFactory : ITemplateProviderFactory
{
    private readonly IEnumerable<ITemplateProvider> _TemplateProviders;

    public TemplateProviderFactory(IEnumerable<ITemplateProvider> templateProviders)
    {
        _TemplateProviders = templateProviders;
    }

    public ITemplateProvider? Get(string key)
    {
        return _TemplateProviders.FirstOrDefault(x => x.AppliesTo(key));
    }
}
