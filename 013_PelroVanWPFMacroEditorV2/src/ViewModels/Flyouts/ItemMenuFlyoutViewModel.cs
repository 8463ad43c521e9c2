/*
 * Base for flyouts tied to an editor item menu entry: each subclass names its menu type, and the
 * header text and icon are looked up from FlyoutMenuItems by that type.
 */
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.IconPacks;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Utility;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
    public abstract class ItemMenuFlyoutViewModel : MenuFlyoutViewModel
    {
        public abstract EditorItemFlyoutMenuType FlyoutMenuType { get; }

        /// <summary>
        /// An instance built with this constructor is not activated, so its message handlers are
        /// not registered.
        /// </summary>
        protected ItemMenuFlyoutViewModel() { }

        protected ItemMenuFlyoutViewModel(IMessenger messenger) : base(messenger)
        {
            IsActive = true;
        }

        public override string FlyoutHeader => FlyoutMenuItems.GetMenuText(FlyoutMenuType);
        public override PackIconForkAwesomeKind FlyoutHeaderIcon => FlyoutMenuItems.GetMenuIcon(FlyoutMenuType);
    }
}
