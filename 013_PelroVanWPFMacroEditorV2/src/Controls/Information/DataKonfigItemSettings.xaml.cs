/*
 * Shows the settings of one data-configuration item in the editor: an editable display name and
 * the configuration entry the item uses. The constructor loads both from the item without marking
 * anything unsaved. The save button writes the display name back through the editor item cache
 * when that name was recorded as unsaved. Both value-editing handlers send the same messenger
 * message, which asks for the value-change window for that single configuration entry.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Enums;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Models;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;

namespace PelroVan.WPF.MacroEditorV2.Controls.Information
{
    public partial class DataKonfigItemSettings : EditorItemSettingsBase
    {
        private readonly DataKonfigItemData _ItemData;

        private readonly clsCacheBase _SiMonCache;
        private readonly EditorItemCache _ItemCache;

        private readonly ISimonDialogService _DialogService;
        private readonly CommunityToolkit.Mvvm.Messaging.IMessenger _Messenger;

        private string _SName = "";
        public string SName
        {
            get => _SName;
            set => SetProperty(ref _SName, value);
        }

        private string _DisplayName = "";
        public string DisplayName
        {
            get => _DisplayName;
            set
            {
                SetProperty(ref _DisplayName, value);
                SetUnsaved(nameof(DisplayName));
            }
        }

        private clsDataKonfig _UsedDataKonfig;
        public clsDataKonfig UsedDataKonfig
        {
            get => _UsedDataKonfig;
            set => SetProperty(ref _UsedDataKonfig, value);
        }

        public DataKonfigItemSettings(clsCacheBase simonCache, EditorItemCache itemCache, ISimonDialogService dialogService, DataKonfigItem item) : base()
        {
            InitializeComponent();

            _SiMonCache = simonCache;
            _ItemCache = itemCache;
            _Item = item;
            _DialogService = dialogService;

            _Messenger = dialogService.GetMessenger();

            // Any Data that is not a DataKonfigItemData, including null, stops construction here,
            // so later code can rely on _ItemData being set.
            if (item.Data is not DataKonfigItemData itemData) throw new ArgumentException($"Data of item {item} was null");

            _ItemData = itemData;

            this.UsedDataKonfig = item.UsedDataKonfig;
            // Writes the backing field through SetProperty instead of the DisplayName setter, so
            // loading the item's name notifies bindings without calling SetUnsaved; a null name
            // becomes an empty string.
            SetProperty(ref this._DisplayName, item.DisplayName ?? "", nameof(DisplayName));
        }

        public override void CleanUp()
        {
            // After this, the save handler returns at its first check, because _Item is no longer
            // an EditorItemBase.
            this._Item = null;
        }

        private void SaveChanges_Button_Click(object sender, RoutedEventArgs e)
        {
            if (this._Item is not EditorItemBase item) return;

            if (!HasUnsavedChanges)
            {
                RaiseToastMessage("No changes to save");
                return;
            }

            // DisplayName is the only property this control writes back, and savedProperties is
            // passed as null rather than as a list.
            if (_UnsavedProperties.Contains(nameof(DisplayName)))
            {
                _ItemCache.UpdateDisplayName(item, DisplayName);
            }

            HasUnsavedChanges = false;
            OnItemSaved(item, savedProperties: null);
        }

        private void CloseFlyout_Button_Click(object sender, RoutedEventArgs e)
        {
            RaiseCloseRequest();
        }

        private void UpdateValue_Button_Click(object sender, RoutedEventArgs e)
        {
            // Nothing is sent when no configuration entry is set; the messenger was taken from the
            // dialog service in the constructor.
            if (this.UsedDataKonfig is not clsDataKonfig dataKonfig || this._SiMonCache is not clsCacheBase simonCache) return;

            // The message takes a list, so the single entry is wrapped in a one-element list.
            var list = new List<clsDataKonfig>() { dataKonfig };

            _Messenger.Send(new OpenChangeDataKonfigValueWindowMessage(simonCache, list));
        }

        private void UpdateValue_TextBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Double-clicking the value box behaves like the update button and opens the same
            // window for the same entry.
            if (this.UsedDataKonfig is not clsDataKonfig dataKonfig || this._SiMonCache is not clsCacheBase simonCache) return;

            var list = new List<clsDataKonfig>() { dataKonfig };

            _Messenger.Send(new OpenChangeDataKonfigValueWindowMessage(simonCache, list));
        }
    }
}
