using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages;

/// <summary>
/// Shows which screens the given screen includes.
/// </summary>
public class OpenXamlIncludeTreeViewMessage(List<clsSchemaXAML> schemas, clsSchemaXAML schema) : IMessage
{
    public List<clsSchemaXAML> Schemas { get; } = schemas;
    public clsSchemaXAML Schema { get; } = schema;
}
