/*
 * Contract for an editor item that holds IO pins. It gives separate lists of inputs and outputs,
 * and raises selection and hover events for a pin with IOElementEventArgs.
 */
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using System;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    public interface IIOElementContainer : IEditorItem
    {
        event EventHandler<IOElementEventArgs> IOElementSelected;

        event EventHandler<IOElementEventArgs> IOElementMouseEnter;

        event EventHandler<IOElementEventArgs> IOElementMouseLeave;

        string ItemDescription { get; }

        List<IIOElement> GetInputs();

        List<IIOElement> GetOutputs();
    }
}
