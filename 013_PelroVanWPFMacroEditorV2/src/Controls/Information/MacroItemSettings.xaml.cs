/*
 * Builds the settings panel for one macro item on the workspace, taking either a MacroItem or a
 * CustomVisuMacroItem, each of which must carry MacroItemData. The constructors copy the item's
 * names, issue state and active flag into observable properties, and build a sorted, deduplicated
 * view of the item's trigger inputs. Edits to the display name and the active flag are only marked
 * as unsaved. The save button then applies them: the name through the item cache, and the active
 * flag as a message on the control messenger. The panel also listens to the macro instance, so its
 * active flag follows changes made elsewhere.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;
using System.Windows.Data;

namespace PelroVan.WPF.MacroEditorV2.Controls.Information
{
    /// <summary>
    /// Represents the settings ui for a macro item
    /// </summary>
    public partial class MacroItemSettings : EditorItemSettingsBase
    {
        #region Fields
        /// <summary>
        /// Used only on save, to apply a changed display name to the item.
        /// </summary>
        private readonly EditorItemCache _ItemCache;
        /// <summary>
        /// Carries the toggle-active and trigger-macro messages that this panel sends.
        /// </summary>
        private readonly IMessenger _ControlMessenger;
        private readonly MacroItemData _ItemData;

        //Observable props
        [ObservableProperty] private object _MacroToolTip;
        [ObservableProperty] private bool _HasToolTip;
        [ObservableProperty] private bool _HasDataTriggers;
        [ObservableProperty] private bool _HasIssues;
        [ObservableProperty] private string _IssueText = "";
        [ObservableProperty] private ICollectionView? _DataTriggers;
        [ObservableProperty] private string _MacroTemplateSName = "";
        [ObservableProperty] private string _MacroSName = "";
        [ObservableProperty] private bool _IsActive;
        [ObservableProperty] private bool _CanToggleActive;


        //Properties
        private string _DisplayName = "";
        #endregion


        #region Constructors
        public MacroItemSettings(EditorItemCache itemCache, IMessenger controlMessenger, MacroItem item)
        {
            InitializeComponent();
            _ItemCache = itemCache;
            _ControlMessenger = controlMessenger;

            _Item = item;

            // The pattern fails for null data as well as for any other data type, so construction
            // throws in both cases.
            if (item.Data is not MacroItemData itemData)
                throw new ArgumentException($"Data of item {item} was null");
            _ItemData = itemData;

            MacroToolTip = null;
            HasToolTip = false;
            // Assigned through the property setter rather than the field, so the instance's change
            // events are subscribed and IsActive and CanToggleActive are set from it.
            MacroInstance = item.MacroInstance;
            MacroTemplateSName = item.UsedMacroTemplate.sName;

            SetProperty(ref _MacroSName, itemData.MacroSName, nameof(MacroSName));
            // Writing the backing field with SetProperty bypasses the DisplayName setter, so the
            // loaded name is not recorded as an unsaved change.
            SetProperty(ref _DisplayName, item.DisplayName, nameof(DisplayName));
            SetProperty(ref _HasIssues, item.HasIssues, nameof(HasIssues));
            SetProperty(ref _IssueText, item.IssueText, nameof(IssueText));


            //Data triggers
            var triggerInputs = GetTriggerInputs(item);
            if (triggerInputs != null && triggerInputs.Count > 0)
            {
                // Blank names are dropped, and the first entry wins among duplicates. For example,
                // inputs named "B", "A", "B" and " " give triggers A and B, and B keeps the
                // IsHidden flag of the first "B".
                var dataTriggers = triggerInputs.Where(x => !string.IsNullOrWhiteSpace(x.IOName))
                                                .Select(x => new InputDataTrigger(x.IOName, x.IsHidden))
                                                .DistinctBy(x => x.Name)
                                                .OrderBy(x => x.Name)
                                                .ToList();

                // When the item has no trigger inputs, DataTriggers stays null and HasDataTriggers
                // stays false.
                DataTriggers = CollectionViewSource.GetDefaultView(dataTriggers);
                HasDataTriggers = true;
            }
        }

        /// <summary>
        /// Same steps as the MacroItem constructor, applied to a custom visu macro item.
        /// </summary>
        public MacroItemSettings(EditorItemCache itemCache, IMessenger controlMessenger, Controls.Workspace.CustomVisuMacroItem item)
        {
            InitializeComponent();
            _ItemCache = itemCache;
            _ControlMessenger = controlMessenger;

            _Item = item;

            if (item.Data is not MacroItemData itemData)
                throw new ArgumentException($"Data of item {item} was null");
            _ItemData = itemData;

            MacroToolTip = null;
            HasToolTip = false;
            MacroInstance = item.MacroInstance;
            MacroTemplateSName = item.UsedMacroTemplate.sName;

            SetProperty(ref _MacroSName, itemData.MacroSName, nameof(MacroSName));
            SetProperty(ref _DisplayName, item.DisplayName, nameof(DisplayName));
            SetProperty(ref _HasIssues, item.HasIssues, nameof(HasIssues));
            SetProperty(ref _IssueText, item.IssueText, nameof(IssueText));


            //Data triggers
            var triggerInputs = GetTriggerInputs(item);
            if (triggerInputs != null && triggerInputs.Count > 0)
            {
                var dataTriggers = triggerInputs.Where(x => !string.IsNullOrWhiteSpace(x.IOName))
                                                .Select(x => new InputDataTrigger(x.IOName, x.IsHidden))
                                                .DistinctBy(x => x.Name)
                                                .OrderBy(x => x.Name)
                                                .ToList();

                DataTriggers = CollectionViewSource.GetDefaultView(dataTriggers);
                HasDataTriggers = true;
            }
        }
        #endregion

        /// <summary>
        /// Type casted access to the item as macro item
        /// </summary>
        public MacroItem? MacroItem => _Item as MacroItem;
        /// <summary>
        /// Type casted access to the item as custom visu macro item
        /// </summary>
        public CustomVisuMacroItem? CustomVisuMacroItem => _Item as CustomVisuMacroItem;

        #region EditorItemBase Functions
        public override void CleanUp()
        {
            // Once the item is cleared, the save and execute buttons return without doing
            // anything.
            _Item = null;
        }
        #endregion

        #region Properties
        /// <summary>
        /// Display name shown in the edit box
        /// </summary>
        public string DisplayName
        {
            get => _DisplayName;
            set
            {
                // SetProperty's result is ignored, so every assignment marks the name as unsaved,
                // even one that repeats the current value.
                SetProperty(ref _DisplayName, value, nameof(DisplayName));
                SetUnsaved(nameof(DisplayName));
            }
        }

        private clsMacro? _MacroInstance;
        public clsMacro? MacroInstance
        {
            get => _MacroInstance;
            set
            {
                // The handler is unhooked from the previous instance first, so that instance can
                // no longer overwrite IsActive on this panel.
                if (_MacroInstance != null)
                {
                    _MacroInstance.PropertyChanged -= MacroInstancePropertyChangedHandler;
                }

                _MacroInstance = value;

                if (_MacroInstance != null)
                {
                    // Any nonzero istAktiv counts as active.
                    IsActive = _MacroInstance.istAktiv != 0;
                    CanToggleActive = true;

                    _MacroInstance.PropertyChanged += MacroInstancePropertyChangedHandler;
                }
                else
                {
                    CanToggleActive = false;
                }
            }
        }


        private void MacroInstancePropertyChangedHandler(object? sender, PropertyChangedEventArgs e)
        {
            // The handler runs for every property change on the instance, not only istAktiv, and
            // each time it re-reads the flag into IsActive.
            if (sender is not clsMacro instance)
                return;

            var newIsActive = instance.istAktiv != 0;
            IsActive = newIsActive;
        }
        #endregion

        #region Event Handlers

        #region Control Handlers
        private void SaveChanges_Button_Click(object sender, RoutedEventArgs e)
        {
            // Returns when the item has been cleared by CleanUp.
            if (_Item is not EditorItemBase item)
                return;

            if (!HasUnsavedChanges)
            //Nothing to save
            {
                RaiseToastMessage("No changes to save");
            }
            else
            //Save changes
            {
                // Only the properties recorded as unsaved are applied; an untouched name is not
                // written back to the cache.
                if (_UnsavedProperties.Contains(nameof(DisplayName)))
                    _ItemCache.UpdateDisplayName(item, DisplayName);
                if (_UnsavedProperties.Contains(nameof(IsActive))
                    && _MacroInstance is clsMacro instance)
                {
                    // The message carries the instance's sName and the new state; this panel does
                    // not change the instance itself.
                    var message = new ToggleMacroIsActiveMessage(instance.sName, IsActive);
                    _ControlMessenger.Send(message);
                }

                // The unsaved flag is cleared before OnItemSaved is raised.
                HasUnsavedChanges = false;
                OnItemSaved(item);
            }
        }

        private void CloseFlyout_Button_Click(object sender, RoutedEventArgs e)
        {
            RaiseCloseRequest();
        }

        private void ExecuteMacro_Button_Click(object sender, RoutedEventArgs e)
        {

            // A MacroItem is checked first. Either way the message is addressed by the item's
            // GeneratedSName rather than by MacroSName.
            if (MacroItem is MacroItem item)
            {
                var message = TriggerMacroMessage.ForMacro(item.GeneratedSName, true, "");
                _ControlMessenger.Send(message);
            }
            else if (CustomVisuMacroItem is CustomVisuMacroItem visuItem)
            {
                var message = TriggerMacroMessage.ForMacro(visuItem.GeneratedSName, true, "");
                _ControlMessenger.Send(message);
            }
        }

        private static List<IIOElement> GetTriggerInputs(MacroItem item)
        {
            // An empty list is returned instead of null, so callers only need to check the count.
            var inputs = item.GetInputs();
            if (inputs == null || inputs.Count == 0)
                return [];

            return inputs.Where(x => x.IsTrigger).ToList();
        }

        private static List<IIOElement> GetTriggerInputs(CustomVisuMacroItem item)
        {
            var inputs = item.GetInputs();
            if (inputs == null || inputs.Count == 0)
                return [];

            return inputs.Where(x => x.IsTrigger).ToList();
        }

        private void ToggleSwitch_Button_Click(object sender, RoutedEventArgs e)
        {
            // This only flips the local flag. The instance learns of the new state through the
            // message sent on save.
            IsActive = !IsActive;

            SetUnsaved(nameof(IsActive));
        }

        #endregion

        #endregion
    }
}
