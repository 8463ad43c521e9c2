using RenreNo.WPF.ViewModels;
using System;
using System.Collections.Generic;

namespace RenreNo.WPF.Interfaces.Services
{
    /// <summary>
    /// Tracks the view models that have been opened and which of them is active.
    /// </summary>
    public interface IViewModelService
    {
        /// <summary>
        /// Keeps track of every instance of a viewmodel, that has been opened.
        /// Note, that this does not mean, that its corresponing viewcontrol exists!
        /// </summary>
        List<Type> ViewModelTypes
        {
            get; 
            set;
        }

        List<Type> SchemaTypes
        {
            get;
            set;
        }

        /// <summary>
        /// The view model that currently has focus; it is set from outside the service.
        /// </summary>
        DevOpsViewModelBase ActiveViewModel
        {
            get;
            set;
        }
    }
}
