/*
 * Edits user records held in the DevOps cache through a filtered list and a set of bound field
 * properties. Each field setter writes its new value into IUnsavedContentStorage under a fixed key
 * per field and raises a matching _IsUnsaved flag, so edits stay attached to each user while the
 * selection moves between users. When an item is loaded, SetItemValues fills the fields from the
 * user object and then replaces each one with any stored unsaved value. SaveItem copies stored
 * values onto the clsUser object, drops them from storage and clears the flags; SaveAllItems does
 * this for every user that has any stored value. The ten key strings must match across the
 * setters, loaders, save, revert and HasUnsavedContent methods.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;
using RenreNo.WPF.Business.Visual;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;

namespace RenreNo.WPF.ViewModels
{
    public partial class ConfiguredUserViewModel : DevOpsCollectionViewModel<clsUser>, ICanSaveCurrent, ICanSave, ICanSaveAll
    {
        /// <summary>
        /// Schemas offered as startup schema, built over the cached schema list and narrowed by
        /// SchemaFilter.
        /// </summary>
        [ObservableProperty]
        private ICollectionView _AvailableSchemasView;
        [ObservableProperty]
        private List<clsSchemaXAML> _AvailableStartupSchemas;
        /// <summary>
        /// Enum values of clsUser.UserTyp paired with their descriptions; SetUserType searches this
        /// list to pick the entry for the loaded user.
        /// </summary>
        [ObservableProperty]
        private List<EnumValueDescription> _AvailableUserTypes;
        /// <summary>
        /// Set after loading when the loaded user's saved type is CollaborationProject, so the view
        /// can block editing of that user.
        /// </summary>
        [ObservableProperty]
        private bool _InputsAreReadonly;

        /// <summary>
        /// One flag per editable field, true while that field of the current item holds a value not
        /// yet written to the clsUser object. They are set by the setters and loaders and all
        /// cleared together by ResetUnsavedFlags.
        /// </summary>
        [ObservableProperty]
        private bool _SelectedStartupSchema_IsUnsaved;
        [ObservableProperty]
        private bool _SelectedUsername_IsUnsaved;
        [ObservableProperty]
        private bool _SelectedPassword_IsUnsaved;
        [ObservableProperty]
        private bool _SelectedXAMLTag_IsUnsaved;
        [ObservableProperty]
        private bool _UserType_IsUnsaved;
        [ObservableProperty]
        private bool _Permission_DKConfig_IsUnsaved;
        [ObservableProperty]
        private bool _Permission_CalcConfig_IsUnsaved;
        [ObservableProperty]
        private bool _Permission_RuleConfig_IsUnsaved;
        [ObservableProperty]
        private bool _Permission_UserConfig_IsUnsaved;
        [ObservableProperty]
        private bool _Permission_XAMLConfig_IsUnsaved;

        /// <summary>
        /// Backing fields for the hand-written properties below; these are not generated, because
        /// their setters must also record the change in the unsaved-content storage.
        /// </summary>
        private string _SelectedUsername = "";
        private string _SelectedPassword = "";

        private clsSchemaXAML _SelectedStartupSchema;
        private string _SelectedXAMLTag = "";

        /// <summary>
        /// Held as the enum value itself; SelectedUserTypeWrapper holds the matching description
        /// entry for the selector.
        /// </summary>
        private clsUser.UserTyp _UserType;

        private bool _Permission_UserConfig;
        private bool _Permission_RuleConfig;
        private bool _Permission_XAMLConfig;
        private bool _Permission_DKConfig;
        private bool _Permission_CalcConfig;

        private EnumValueDescription _SelectedUserTypeWrapper;
        /// <summary>
        /// The final base argument is passed as true; its meaning lies in the base class. Field
        /// initialisation order matters: ItemView needs GetCollection, which reads _Cache, set by
        /// the base constructor.
        /// </summary>
        public ConfiguredUserViewModel(DevOpsCache cache,
            IMessageService messageService,
            ILogger logger,
            IUnsavedContentStorage contentStorage) : base(cache, messageService, logger, contentStorage, true)
        {
            TypeDescription = "user";
            ItemView = CreateViewSource(GetCollection(), "Benutzername");
            // Case-insensitive substring match on the user name; an empty FilterText matches every
            // user, since Contains with an empty string returns true.
            ItemView.Filter = item => item is clsUser user && user.Benutzername.Contains(FilterText, System.StringComparison.OrdinalIgnoreCase);

            AvailableSchemasView = CreateViewSource(_Cache.CachedSchemaXAML, "sName");
            AvailableSchemasView.Filter = SchemaFilter;
            // Filled once here, so SetUserType can only select user types that existed when the
            // view model was created.
            AvailableUserTypes = new List<EnumValueDescription>(modEnumHelper.GetAllValuesAndDescriptions(typeof(clsUser.UserTyp)));
        }
        /// <summary>
        /// Hides any item that is not a schema, any schema whose name is null or whitespace, and
        /// the two global resource schemas (compared ignoring case), so they can't be chosen as
        /// startup schema.
        /// </summary>
        private bool SchemaFilter(object item)
        {
            if (item is not clsSchemaXAML schema) return false;

            var name = schema.sName;

            if (string.IsNullOrWhiteSpace(name)) return false;

            if (string.Equals(name, "_GlobalResources", System.StringComparison.InvariantCultureIgnoreCase)) return false;

            if (string.Equals(name, "_GlobalResources_Xamarin", System.StringComparison.InvariantCultureIgnoreCase)) return false;

            return true;
        }

        protected override IEnumerable<clsUser> GetCollection()
        {
            return _Cache.CachedUser;
        }
        protected override SavableContent GetContentType()
        {
            return SavableContent.User;
        }
        /// <summary>
        /// Save and revert are always allowed, whether or not the item has stored changes.
        /// </summary>
        protected override bool CanSaveItemExecute(clsUser item) => true;
        protected override bool CanRevertChangesExecute(clsUser item) => true;
        /// <summary>
        /// Pattern shared by all field properties below: a value set by the view is stored under
        /// the field's key for the current item and flagged unsaved. While the base class is
        /// switching items, the loaders set these same properties, and the guard keeps those loaded
        /// values from being recorded as edits.
        /// </summary>
        public string SelectedUsername
        {
            get => _SelectedUsername;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null) // don't save unsaved change while item is currently changing and loads the cached values
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "Username");
                    SelectedUsername_IsUnsaved = true;
                }
                SetProperty(ref _SelectedUsername, value);
            }
        }
        public string SelectedPassword
        {
            get => _SelectedPassword;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null) // don't save unsaved change while item is currently changing and loads the cached values
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "Password");
                    SelectedPassword_IsUnsaved = true;
                }
                SetProperty(ref _SelectedPassword, value);
            }
        }
        public clsSchemaXAML SelectedStartupSchema
        {
            get => _SelectedStartupSchema;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null) // don't save unsaved change while item is currently changing and loads the cached values
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "StartupSchema");
                    SelectedStartupSchema_IsUnsaved = true;
                }
                SetProperty(ref _SelectedStartupSchema, value);
            }
        }
        public string SelectedXAMLTag
        {
            get => _SelectedXAMLTag;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null) // don't save unsaved change while item is currently changing and loads the cached values
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "XAMLTag");
                    SelectedXAMLTag_IsUnsaved = true;
                }
                SetProperty(ref _SelectedXAMLTag, value);
            }
        }
        /// <summary>
        /// Stored under the key "UserType" as a clsUser.UserTyp value; SaveItem writes it to
        /// rightConfigView.
        /// </summary>
        public clsUser.UserTyp UserType
        {
            get => _UserType;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null) // don't save unsaved change while item is currently changing and loads the cached values
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "UserType");
                    UserType_IsUnsaved = true;
                }
                SetProperty(ref _UserType, value);
            }
        }
        /// <summary>
        /// The permission properties use keys that differ from their names: UserConfig is
        /// "UserView", RuleConfig "RegelView", XAMLConfig "XAMLView", DKConfig "DKView", CalcConfig
        /// "CalcView".
        /// </summary>
        public bool Permission_UserConfig
        {
            get => _Permission_UserConfig;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null) // don't save unsaved change while item is currently changing and loads the cached values
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "UserView");
                    Permission_UserConfig_IsUnsaved = true;
                }
                SetProperty(ref _Permission_UserConfig, value);
            }
        }
        public bool Permission_RuleConfig
        {
            get => _Permission_RuleConfig;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null) // don't save unsaved change while item is currently changing and loads the cached values
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "RegelView");
                    Permission_RuleConfig_IsUnsaved = true;
                }
                SetProperty(ref _Permission_RuleConfig, value);
            }
        }
        public bool Permission_XAMLConfig
        {
            get => _Permission_XAMLConfig;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null) // don't save unsaved change while item is currently changing and loads the cached values
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "XAMLView");
                    Permission_XAMLConfig_IsUnsaved = true;
                }
                SetProperty(ref _Permission_XAMLConfig, value);
            }
        }
        public bool Permission_DKConfig
        {
            get => _Permission_DKConfig;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null) // don't save unsaved change while item is currently changing and loads the cached values
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "DKView");
                    Permission_DKConfig_IsUnsaved = true;
                }
                SetProperty(ref _Permission_DKConfig, value);
            }
        }
        public bool Permission_CalcConfig
        {
            get => _Permission_CalcConfig;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null) // don't save unsaved change while item is currently changing and loads the cached values
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "CalcView");
                    Permission_CalcConfig_IsUnsaved = true;
                }
                SetProperty(ref _Permission_CalcConfig, value);
            }
        }
        /// <summary>
        /// Only the selector's display entry; setting it records nothing in unsaved storage, which
        /// is why SetUserType also sets UserType.
        /// </summary>
        public EnumValueDescription SelectedUserTypeWrapper
        {
            get => _SelectedUserTypeWrapper;
            set
            {
                SetProperty(ref _SelectedUserTypeWrapper, value);
            }
        }

        /// <summary>
        /// Resets every field through its public setter, so the same guard applies: values are
        /// recorded as unsaved only if the base class is not mid-switch and an item is current. The
        /// user type falls back to MaximalRights.
        /// </summary>
        protected override void ClearLoadedItem()
        {
            SelectedUsername = "";
            SelectedXAMLTag = "";
            SelectedPassword = "";
            SelectedStartupSchema = null!;
            UserType = clsUser.UserTyp.MaximalRights;
            Permission_DKConfig = false;
            Permission_RuleConfig = false;
            Permission_UserConfig = false;
            Permission_XAMLConfig = false;
            Permission_CalcConfig = false;
        }
        /// <summary>
        /// Order matters only for the awaited password step, which sends a password-changed message
        /// after SelectedPassword is set. Each loader raises its _IsUnsaved flag only when storage
        /// holds a value for it.
        /// </summary>
        protected override async Task SetItemValues(clsUser item)
        {
            if (item == null) return;
            SetUsername(item);
            SetUserXAMLTag(item);
            await SetPassword(item);
            SetStartupSchema(item);
            SetUserType(item);
            SetPermissions(item);
        }
        protected override async Task AfterLoadItemCommand(clsUser item)
        {
            if (item == null) return;

            // Reads the user's saved rightConfigView, not a stored unsaved user type, so an
            // unsaved change to CollaborationProject does not make inputs read-only until it is
            // saved.
            InputsAreReadonly = item.rightConfigView == clsUser.UserTyp.CollaborationProject;
            await Task.CompletedTask;
        }
        /// <summary>
        /// Starts from Benutzername and prefers a stored non-null value, for example a stored "bob"
        /// over the saved "alice", flagging the field unsaved.
        /// </summary>
        private void SetUsername(clsUser item)
        {
            var username = item.Benutzername;
            if (_ContentStorage.TryGetUnsavedContent(item, "Username", out string? unsavedUsername) && unsavedUsername != null)
            {
                username = unsavedUsername;
                SelectedUsername_IsUnsaved = true;
            }
            SelectedUsername = username;
        }
        /// <summary>
        /// Same override pattern as the user name, then notifies listeners through the message
        /// service that the displayed password changed.
        /// </summary>
        private async Task SetPassword(clsUser item)
        {
            var password = item.Passwort;
            if (_ContentStorage.TryGetUnsavedContent(item, "Password", out string? unsavedPassword) && unsavedPassword != null)
            {
                password = unsavedPassword;
                SelectedPassword_IsUnsaved = true;
            }
            SelectedPassword = password;
            await _MessageService.SendUserPasswordChangedMessage();
        }
        /// <summary>
        /// When storage reports an unsaved startup schema, the stored schema is used even if it is
        /// null, and wasNewlySet stops the fallback below, so a cleared selection stays cleared
        /// instead of showing the saved schema.
        /// </summary>
        private void SetStartupSchema(clsUser item)
        {
            bool wasNewlySet = false;
            var startupSchemaName = item.startupSchema;
            clsSchemaXAML? startupSchema = null;
            if (_ContentStorage.HasUnsavedChange<clsUser, string>(item, "StartupSchema"))
            {
                if (_ContentStorage.TryGetUnsavedContent(item, "StartupSchema", out clsSchemaXAML? unsavedStartupSchema) && unsavedStartupSchema != null)
                {
                    startupSchema = unsavedStartupSchema;
                }
                wasNewlySet = true;
                SelectedStartupSchema_IsUnsaved = true;
            }

            if (startupSchema == null && !wasNewlySet && !string.IsNullOrWhiteSpace(startupSchemaName))
            {
                // Looks the saved name up in the cache with an exact, case-sensitive match; a name
                // with no matching schema leaves the selection null.
                startupSchema = _Cache.CachedSchemaXAML.FirstOrDefault(x => string.Equals(startupSchemaName, x.sName));
            }

            SelectedStartupSchema = startupSchema!;
        }
        private void SetUserXAMLTag(clsUser item)
        {
            var tag = item.UserXamlTag;
            if (_ContentStorage.TryGetUnsavedContent(item, "XAMLTag", out string? unsavedTag) && unsavedTag != null)
            {
                tag = unsavedTag;
                SelectedXAMLTag_IsUnsaved = true;
            }
            SelectedXAMLTag = tag;
        }
        /// <summary>
        /// The UserTyp? out type lets a missing stored value come back as null, keeping the saved
        /// rightConfigView.
        /// </summary>
        private void SetUserType(clsUser item)
        {
            var userType = item.rightConfigView;
            if (_ContentStorage.TryGetUnsavedContent(item, "UserType", out clsUser.UserTyp? unsavedUserType) && unsavedUserType != null)
            {
                userType = unsavedUserType.Value;
                UserType_IsUnsaved = true;
            }
            // If no description entry matches, neither the wrapper nor UserType is changed and the
            // previous values stay shown, although the unsaved flag may already be set.
            var selectedItem = AvailableUserTypes?.FirstOrDefault(x => Equals(x.EnumValue, userType));
            if (selectedItem is not null)
            {
                SelectedUserTypeWrapper = selectedItem;
                UserType = userType;
            }

        }
        /// <summary>
        /// Any non-zero stored value counts as granted: 0 gives false, while 1 or 2 gives true.
        /// SaveItem writes back only 1 or 0, so a stored 2 becomes 1 once that permission is
        /// changed and saved.
        /// </summary>
        internal static bool IsPermissionGranted(int permissionValue) => permissionValue != 0;

        private void SetPermissions(clsUser item)
        {
            var dkConfig = IsPermissionGranted(item.rightDKView);
            var ruleview = IsPermissionGranted(item.rightRegelView);
            var userview = IsPermissionGranted(item.rightUserView);
            var xamlview = IsPermissionGranted(item.rightXAMLView);
            var calcview = IsPermissionGranted(item.rightCalcView);

            // Unlike the string fields, a bool has no null case, so any stored value, true or
            // false, replaces the saved permission.
            if (_ContentStorage.TryGetUnsavedContent(item, "DKView", out bool unsavedDkView))
            {
                dkConfig = unsavedDkView;
                Permission_DKConfig_IsUnsaved = true;
            }
            if (_ContentStorage.TryGetUnsavedContent(item, "RegelView", out bool unsavedRuleView))
            {
                ruleview = unsavedRuleView;
                Permission_RuleConfig_IsUnsaved = true;
            }
            if (_ContentStorage.TryGetUnsavedContent(item, "UserView", out bool unsavedUserView))
            {
                userview = unsavedUserView;
                Permission_UserConfig_IsUnsaved = true;
            }
            if (_ContentStorage.TryGetUnsavedContent(item, "XAMLView", out bool unsavedXamlView))
            {
                xamlview = unsavedXamlView;
                Permission_XAMLConfig_IsUnsaved = true;
            }
            if (_ContentStorage.TryGetUnsavedContent(item, "CalcView", out bool unsavedCalcView))
            {
                calcview = unsavedCalcView;
                Permission_CalcConfig_IsUnsaved = true;
            }

            // Assigned last so every permission reflects the saved value merged with storage
            // before the view sees it.
            Permission_DKConfig = dkConfig;
            Permission_RuleConfig = ruleview;
            Permission_UserConfig = userview;
            Permission_XAMLConfig = xamlview;
            Permission_CalcConfig = calcview;
        }
        /// <summary>
        /// Base-class save path; notifies like SaveCurrent.
        /// </summary>
        protected override async Task SaveCurrentItem(clsUser item)
        {
            await SaveItem(item);
        }
        /// <summary>
        /// Does nothing when no item is selected; otherwise saves the selected user with
        /// notification.
        /// </summary>
        public async Task SaveCurrent()
        {
            var item = CurrentItem;
            if (item == null) return;

            await SaveItem(item);
        }
        public async Task SaveAll()
        {
            await SaveAllItems();
        }

        /// <summary>
        /// For each of the ten keys, a stored value is copied onto the clsUser field and then
        /// removed from storage, so a second save of the same item finds nothing to copy. With
        /// notify false, as SaveAllItems uses, no per-item toast or saved message is sent.
        /// </summary>
        private async Task SaveItem(clsUser item, bool notify = true)
        {
            if (item == null) return;

            if (_ContentStorage.HasUnsavedChange<clsUser, string>(item, "Username"))
            {
                var username = _ContentStorage.GetUnsavedContent<string>(item, "Username", null!);
                item.Benutzername = username;
                _ContentStorage.RevertUnsavedContent<clsUser, string>(item, "Username");
            }
            if (_ContentStorage.HasUnsavedChange<clsUser, string>(item, "Password"))
            {
                var password = _ContentStorage.GetUnsavedContent<string>(item, "Password", null!);
                item.Passwort = password;
                _ContentStorage.RevertUnsavedContent<clsUser, string>(item, "Password");
            }
            if (_ContentStorage.HasUnsavedChange<clsUser, clsSchemaXAML>(item, "StartupSchema"))
            {
                var schema = _ContentStorage.GetUnsavedContent<clsSchemaXAML>(item, "StartupSchema", null!);
                // A stored null schema is saved under the name "Main".
                item.startupSchema = schema?.sName ?? "Main";
                _ContentStorage.RevertUnsavedContent<clsUser, clsSchemaXAML>(item, "StartupSchema");
            }
            if (_ContentStorage.HasUnsavedChange<clsUser, string>(item, "XAMLTag"))
            {
                var tag = _ContentStorage.GetUnsavedContent<string>(item, "XAMLTag", null!);
                item.UserXamlTag = tag;
                _ContentStorage.RevertUnsavedContent<clsUser, string>(item, "XAMLTag");
            }
            if (_ContentStorage.HasUnsavedChange<clsUser, clsUser.UserTyp>(item, "UserType"))
            {
                // MaximalRights is the fallback used only if no stored value can be read despite
                // the check above.
                var userType = _ContentStorage.GetUnsavedContent<clsUser.UserTyp>(item, "UserType", clsUser.UserTyp.MaximalRights);
                item.rightConfigView = userType;
                _ContentStorage.RevertUnsavedContent<clsUser, clsUser.UserTyp>(item, "UserType");
            }

            if (_ContentStorage.HasUnsavedChange<clsUser, bool>(item, "UserView"))
            {
                // Booleans become the integer form used by the right fields: true gives 1, false
                // gives 0.
                var value = _ContentStorage.GetUnsavedContent<bool>(item, "UserView", false) ? 1 : 0;
                item.rightUserView = value;
                _ContentStorage.RevertUnsavedContent<clsUser, bool>(item, "UserView");
            }
            if (_ContentStorage.HasUnsavedChange<clsUser, bool>(item, "RegelView"))
            {
                var value = _ContentStorage.GetUnsavedContent<bool>(item, "RegelView", false) ? 1 : 0;
                item.rightRegelView = value;
                _ContentStorage.RevertUnsavedContent<clsUser, bool>(item, "RegelView");
            }
            if (_ContentStorage.HasUnsavedChange<clsUser, bool>(item, "XAMLView"))
            {
                var value = _ContentStorage.GetUnsavedContent<bool>(item, "XAMLView", false) ? 1 : 0;
                item.rightXAMLView = value;
                _ContentStorage.RevertUnsavedContent<clsUser, bool>(item, "XAMLView");
            }
            if (_ContentStorage.HasUnsavedChange<clsUser, bool>(item, "DKView"))
            {
                var value = _ContentStorage.GetUnsavedContent<bool>(item, "DKView", false) ? 1 : 0;
                item.rightDKView = value;
                _ContentStorage.RevertUnsavedContent<clsUser, bool>(item, "DKView");
            }
            if (_ContentStorage.HasUnsavedChange<clsUser, bool>(item, "CalcView"))
            {
                var value = _ContentStorage.GetUnsavedContent<bool>(item, "CalcView", false) ? 1 : 0;
                item.rightCalcView = value;
                _ContentStorage.RevertUnsavedContent<clsUser, bool>(item, "CalcView");
            }

            // Clears the item's own change marker; the view's flags are reset only when this item
            // is the one loaded, so saving other users in bulk leaves the displayed flags alone.
            item.HasUnsavedChanges = false;
            if (IsItemLoaded(item)) await ResetUnsavedFlags();
            if (notify)
            {
                await _MessageService.SendToastMessage(OutputStringHelper.SingleItemSavedMessage(TypeDescription));
                await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.User, item);
            }
        }
        /// <summary>
        /// Collects users with a stored value under any of the ten keys and removes duplicates, so
        /// a user with both a "Username" and a "DKView" change appears in two lists but is saved
        /// once. Each save runs without notification, followed by one toast and one saved message
        /// with a null item standing for all users.
        /// </summary>
        protected override async Task SaveAllItems()
        {
            var usernameItems = _ContentStorage.GetUnsavedItems<string, clsUser>("Username");
            var passwordItems = _ContentStorage.GetUnsavedItems<string, clsUser>("Password");
            var startupschemaItems = _ContentStorage.GetUnsavedItems<clsSchemaXAML, clsUser>("StartupSchema");
            var userxamltagItems = _ContentStorage.GetUnsavedItems<string, clsUser>("XAMLTag");
            var usertypeItems = _ContentStorage.GetUnsavedItems<clsUser.UserTyp, clsUser>("UserType");
            var rightuserviewItems = _ContentStorage.GetUnsavedItems<bool, clsUser>("UserView");
            var rightregelviewItems = _ContentStorage.GetUnsavedItems<bool, clsUser>("RegelView");
            var rightxamlviewItems = _ContentStorage.GetUnsavedItems<bool, clsUser>("XAMLView");
            var rightdkviewItems = _ContentStorage.GetUnsavedItems<bool, clsUser>("DKView");
            var rightcalcviewItems = _ContentStorage.GetUnsavedItems<bool, clsUser>("CalcView");
            var uniqueUnsavedItems = usernameItems
                .Concat(passwordItems)
                .Concat(startupschemaItems)
                .Concat(usertypeItems)
                .Concat(rightuserviewItems)
                .Concat(rightregelviewItems)
                .Concat(rightxamlviewItems)
                .Concat(rightdkviewItems)
                .Concat(rightcalcviewItems)
                .Concat(userxamltagItems)
                .Distinct()
                .ToList();

            foreach (var unsavedItem in uniqueUnsavedItems)
            {
                await SaveItem(unsavedItem, false);
            }

            await _MessageService.SendToastMessage(OutputStringHelper.AllItemsSavedMessage(TypeDescription));
            await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.User, null!);
        }
        /// <summary>
        /// Wraps a new identifier into a user with that name; returns null when the cache refuses
        /// it.
        /// </summary>
        protected override async Task<clsUser> AddNewItemToCache(string identifier)
        {
            var item = new clsUser
            {
                Benutzername = identifier
            };
            var added = await AddNewItemToCache(item);
            return added ? item : null!;
        }
        /// <summary>
        /// Rejects the user when the identifier already exists in the collection or fails
        /// validation; the duplicate check runs first, and only a user passing both is appended to
        /// the cached list.
        /// </summary>
        protected override async Task<bool> AddNewItemToCache(clsUser item)
        {
            // valid identifier
            var identifier = item.GetIdentifier();
            var containsItem = await CollectionContainsItemWithIdentifier(identifier);
            if (containsItem) return false;
            var validIdentifier = await IsIdentifierValid(identifier);
            if (!validIdentifier) return false;

            _Cache.CachedUser.Add(item);
            return true;
        }
        protected override void RemoveItemFromCache(clsUser item)
        {
            _Cache.CachedUser.Remove(item);
        }
        /// <summary>
        /// Drops the stored value under every key for this user, leaving the clsUser object as it
        /// was. The _IsUnsaved flags are not touched here.
        /// </summary>
        protected override async Task RevertItemChanges(clsUser item)
        {
            _ContentStorage.RevertUnsavedContent<clsUser, string>(item, "Username");
            _ContentStorage.RevertUnsavedContent<clsUser, string>(item, "Password");
            _ContentStorage.RevertUnsavedContent<clsUser, clsSchemaXAML>(item, "StartupSchema");
            _ContentStorage.RevertUnsavedContent<clsUser, string>(item, "XAMLTag");
            _ContentStorage.RevertUnsavedContent<clsUser, clsUser.UserTyp>(item, "UserType");
            _ContentStorage.RevertUnsavedContent<clsUser, bool>(item, "UserView");
            _ContentStorage.RevertUnsavedContent<clsUser, bool>(item, "RegelView");
            _ContentStorage.RevertUnsavedContent<clsUser, bool>(item, "XAMLView");
            _ContentStorage.RevertUnsavedContent<clsUser, bool>(item, "DKView");
            _ContentStorage.RevertUnsavedContent<clsUser, bool>(item, "CalcView");
            await Task.CompletedTask;
        }
        /// <summary>
        /// Clears all ten field flags at once; the stored values themselves are not changed.
        /// </summary>
        protected override async Task ResetUnsavedFlags()
        {
            SelectedPassword_IsUnsaved = false;
            SelectedStartupSchema_IsUnsaved = false;
            SelectedUsername_IsUnsaved = false;
            SelectedXAMLTag_IsUnsaved = false;
            UserType_IsUnsaved = false;
            Permission_DKConfig_IsUnsaved = false;
            Permission_CalcConfig_IsUnsaved = false;
            Permission_RuleConfig_IsUnsaved = false;
            Permission_UserConfig_IsUnsaved = false;
            Permission_XAMLConfig_IsUnsaved = false;
            await Task.CompletedTask;
        }

        /// <summary>
        /// Checks only the current item, stopping at the first key with a stored change; with no
        /// current item it reports nothing unsaved.
        /// </summary>
        public bool HasUnsavedContent()
        {
            if (CurrentItem == null) return false;

            return _ContentStorage.HasUnsavedChange<clsUser, string>(CurrentItem, "Username") ||
                   _ContentStorage.HasUnsavedChange<clsUser, string>(CurrentItem, "Password") ||
                   _ContentStorage.HasUnsavedChange<clsUser, clsSchemaXAML>(CurrentItem, "StartupSchema") ||
                   _ContentStorage.HasUnsavedChange<clsUser, string>(CurrentItem, "XAMLTag") ||
                   _ContentStorage.HasUnsavedChange<clsUser, clsUser.UserTyp>(CurrentItem, "UserType") ||
                   _ContentStorage.HasUnsavedChange<clsUser, bool>(CurrentItem, "UserView") ||
                   _ContentStorage.HasUnsavedChange<clsUser, bool>(CurrentItem, "RegelView") ||
                   _ContentStorage.HasUnsavedChange<clsUser, bool>(CurrentItem, "XAMLView") ||
                   _ContentStorage.HasUnsavedChange<clsUser, bool>(CurrentItem, "DKView") ||
                   _ContentStorage.HasUnsavedChange<clsUser, bool>(CurrentItem, "CalcView");
        }
    }
}
