/*
 * Abstract observable base that gives each item a sort key and a flag marking groups.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace SiMon_Common.Models;

public abstract class XamlSchemaItemBase : ObservableObject
{
    public abstract string OrderKey {  get; }
    public abstract bool IsGroup {  get; }
}
