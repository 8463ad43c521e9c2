/*
 * Declares a generic lookup that returns a builder of any requested ITemplateFileBuilder type.
 */
using SiMon_Common.Packages.FileBuilder;

namespace SiMon_Common.Packages.Contracts;

public interface ITemplateFileBuilderFactory
{
    TBuilder Get<TBuilder>() where TBuilder : ITemplateFileBuilder;
}
