/*
 * Wraps a clsSchemaXAML as a non-group item sorted by its sName, with an observable selection
 * flag. The unsaved-changes flag reads and writes through to the wrapped schema. When the schema
 * raises a HasUnsavedChanges change notice, the item raises the same notice, so bindings on the
 * item stay current.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Common.Services;
using SiMon_Classes;
using System;
using System.ComponentModel;
using System.Diagnostics;

namespace SiMon_Common.Models;

[DebuggerDisplay("Schema item: {OrderKey}")]
public partial class XamlSchemaItem : XamlSchemaItemBase, ISavable
{
    [ObservableProperty]
    private bool _IsSelected;

    public XamlSchemaItem(clsSchemaXAML xamlSchema)
    {
        XamlSchema = xamlSchema;
        xamlSchema.PropertyChanged += XamlSchema_PropertyChanged;
    }

    public clsSchemaXAML XamlSchema { get; }

    public override string OrderKey => XamlSchema.sName!;
    public override bool IsGroup => false;

    public bool HasUnsavedChanges
    {
        get => XamlSchema.HasUnsavedChanges;
        set
        {
            XamlSchema.HasUnsavedChanges = value;
            OnPropertyChanged(nameof(HasUnsavedChanges));
        }
    }

    #region Private methods

    private void XamlSchema_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        // Only this one property is forwarded, and other schema changes raise nothing here.
        if (string.Equals(e.PropertyName, nameof(HasUnsavedChanges)))
        {
            OnPropertyChanged(nameof(HasUnsavedChanges));
        }
    }
    #endregion
}
