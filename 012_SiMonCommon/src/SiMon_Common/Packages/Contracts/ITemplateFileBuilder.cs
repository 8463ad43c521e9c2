/*
 * Declares template file builders; the self-referencing generic constraint lets Initialise return
 * the concrete builder type.
 */
using SiMon_Common.Packages.FileBuilder;

namespace SiMon_Common.Packages.Contracts;

public interface ITemplateFileBuilder
{
    TemplateFileBuilderResult Build();
    bool AppliesTo<TBuilder>();
}

public interface ITemplateFileBuilder<TBuilder>: ITemplateFileBuilder
    where TBuilder: ITemplateFileBuilder<TBuilder>
{
    TBuilder Initialise();
}
