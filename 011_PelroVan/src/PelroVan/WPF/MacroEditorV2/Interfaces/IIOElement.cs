/*
 * Contract for one input or output pin on an editor item. It carries the pin's names, its
 * position, its required, trigger, placeholder and hidden flags, an input type, a fixed value and
 * a datakonfig type. It also exposes its owning container and raises mouse down, enter and leave
 * events.
 */
using SiMon_Classes;
using SiMon_Common.EventArguments;
using System;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    public interface IIOElement : IEditorItem
    {
        string PName { get; set; }

        string IOName { get; set; }

        int Position { get; set; }

        bool IsRequired { get; set; }

        bool IsTrigger { get; set; }

        bool IsPlaceholder { get; set; }

        bool IsHidden { get; set; }

        MetaValueInputType MetaValueInputType { get; set; }

        string FixedValue { get; set; }

        clsDataKonfig.DataKonfigTyp IODKType { get; set; }

        string GetDisplayName();

        IIOElementContainer GetParent();

        IOElementType GetIOElementType();

        event EventHandler<PointerEventArgs> IOElementMouseDown;
        event EventHandler IOElementMouseEnter;
        event EventHandler IOElementMouseLeave;
    }
}
