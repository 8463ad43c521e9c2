/*
 * Base for settings flyouts that edit one editor item: derived classes store it in _Item, call
 * SetUnsaved as properties change, and raise the save, toast and close events through the
 * protected helpers.
 */
using PelroVan.WPF.MacroEditorV2.Events;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using SiMon_Classes;
using SiMon_Common.MacroEditor;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace PelroVan.WPF.MacroEditorV2.Controls.Base
{
    public class EditorItemSettingsBase : EditorItemBase, ISettingsFlyout, ISavable, ICleanUp
    {
        /// <summary>
        /// Starts null; while it is null, IsItemCurrentlyDisplayed returns false for every item.
        /// </summary>
        protected EditorItemBase _Item;
        /// <summary>
        /// Changed property names, each kept only once by SetUnsaved.
        /// </summary>
        protected readonly List<string> _UnsavedProperties = new();
        
        private bool _HasUnsavedChanges;
        
        public event SettingsFlyoutSaveEventHandler? ItemSaved;
        public event EventHandler<string>? ToastMessage;
        public event EventHandler? CloseRequest;

        protected void OnItemSaved(EditorItemBase item, List<string> savedProperties = null)
        {
            ItemSaved?.Invoke(this, new SettingsFlyoutSaveEventArgs(item, savedProperties));
        }
        
        protected void RaiseToastMessage(string message)
        {
            ToastMessage?.Invoke(this, message);
        }
        
        protected void RaiseCloseRequest()
        {
            CloseRequest?.Invoke(this, EventArgs.Empty);
        }
        
        public virtual void CleanUp()
        {
        }
        
        public bool IsItemCurrentlyDisplayed(EditorItemBase item)
        {
            // With _Item null the ?. gives null, which fails the == true test, so the method
            // returns false.
            return item != null && _Item?.Equals(item) == true;
        }
        
        #region ISavable / ISettingsFlyout
        public bool HasUnsavedChanges 
        { 
            get => _HasUnsavedChanges; 
            set => SetProperty(ref _HasUnsavedChanges, value); 
        }
        
        protected void SetUnsaved([CallerMemberName] string propertyName = null)
        {
            // From a setter called without arguments, CallerMemberName supplies that property's
            // name, e.g. Delay; a repeated name is not added again, but the flag is still set.
            if (propertyName != null && !_UnsavedProperties.Contains(propertyName))
            {
                _UnsavedProperties.Add(propertyName);
            }
            HasUnsavedChanges = true;
        }
        #endregion
    }
}
