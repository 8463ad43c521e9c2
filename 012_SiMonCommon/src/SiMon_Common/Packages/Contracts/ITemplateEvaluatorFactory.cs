/*
 * Declares creation of a template evaluator configured from project builder arguments.
 */
using SiMon_Common.Packages.FileBuilder;

namespace SiMon_Common.Packages.Contracts;

public interface ITemplateEvaluatorFactory
{
    ITemplateEvaluator Create(ProjectBuilderArguments options);
}
