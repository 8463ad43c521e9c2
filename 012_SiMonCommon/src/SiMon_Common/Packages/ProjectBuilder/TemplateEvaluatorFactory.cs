/*
 * Creates a new TemplateEvaluator on each call; every evaluator shares the injected location
 * manager but is bound to the builder arguments passed in.
 */
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.FileBuilder;

namespace SiMon_Common.Packages.ProjectBuilder;

public class TemplateEvaluatorFactory : ITemplateEvaluatorFactory
{
    private readonly IPackageProjectLocationManager _ContentLocator;

    public TemplateEvaluatorFactory(IPackageProjectLocationManager contentLocator)
    {
        _ContentLocator = contentLocator;
    }
    
    public ITemplateEvaluator Create(ProjectBuilderArguments options) => new TemplateEvaluator(_ContentLocator, options);
}
