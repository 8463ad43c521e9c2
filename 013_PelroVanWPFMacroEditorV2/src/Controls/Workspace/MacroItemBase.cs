/*
 * Provides the shared behavior of a macro block in the editor workspace. It builds input and
 * output elements from template metadata, merges them with saved IO layouts, and re-raises their
 * mouse events with the macro item as sender. The constructor fixes the generated macro name,
 * which later keys the trigger and toggle messages, the output data-config lookup and the macro
 * instance lookup in a cache. Derived classes supply the concrete IO controls through CreateInput
 * and CreateOutput. Assigning MacroInstance ties the active flag to the runtime macro, and
 * CleanIOs removes the IO event handlers that creation attached.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using SiMon_Common;
using SiMon_Common.EventArguments;
using System.ComponentModel;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System;
using System.Linq;


namespace PelroVan.WPF.MacroEditorV2.Controls.Workspace
{
    public abstract partial class MacroItemBase : EditorWorkspaceItem, IIOElementContainer, IEditorItem, IDataItem<MacroItemData>, IDataItem
    {
        #region protected fields

        protected readonly ILogger _Logger;

        /// <summary>
        /// Read-only flag as passed to the constructor; nothing in this class changes it
        /// afterwards.
        /// </summary>
        protected readonly bool _IsReadOnly;

        #endregion protected fields

        #region private fields

        /// <summary>
        /// The toolkit generates an observable Data property from this field, and BaseData exposes
        /// that property through the non-generic data interface.
        /// </summary>
        [ObservableProperty]
        private MacroItemData _Data;

        /// <summary>
        /// Backing field for MacroInstance. It is only set through the property so the
        /// PropertyChanged subscription stays paired with the current instance.
        /// </summary>
        private clsMacro _MacroInstance;

        #endregion private fields

        #region protected fields

        /// <summary>
        /// Filled by RegisterMacroContextMenu. It stays null until then, and while it is null a
        /// right click is swallowed without opening anything.
        /// </summary>
        protected ContextMenu _ContextMenu;

        #endregion protected fields

        #region private fields

        /// <summary>
        /// Starts as true and is overwritten from istAktiv once a macro instance is attached, or
        /// from the toggle result.
        /// </summary>
        [ObservableProperty]
        private bool _IsActive = true;

        /// <summary>
        /// Stays false until a macro instance is attached and goes back to false when the instance
        /// is cleared.
        /// </summary>
        [ObservableProperty]
        private bool _CanToggleActive = false;

        [ObservableProperty]
        private string _DisplayName = "";

        #endregion private fields

        #region protected constructors

        protected MacroItemBase(
            clsMacroVorlage template, 
            clsMacroTemplateMetaDataParser parser, 
            IEditorMacroSNameGenerator sNameGenerator,
            ILogger logger, 
            IMessenger messager,
            string macroSName = null, 
            List<IOItemData> cachedInputs = null,
            List<IOItemData> cachedOutputs = null,
            bool isReadOnly = false)
            : base(messager)
        {
            _Logger = logger;

            _IsReadOnly = isReadOnly;

            UsedMacroTemplate = template;

            Parser = parser;

            SNameGenerator = sNameGenerator;

            // The flags record whether a cache was supplied, even an empty one. An empty cache
            // list still leads to syncing, which keeps every parsed IO.
            HasCachedInputs = cachedInputs != null;

            HasCachedOutputs = cachedOutputs != null;

            if (cachedInputs != null)
            {
                CachedInputs.AddRange(cachedInputs);
            }

            if (cachedOutputs != null)
            {
                CachedOutputs.AddRange(cachedOutputs);
            }

            // A null metadata result aborts construction with an exception, after the caches have
            // already been copied, so no half-built item is returned.
            MetaData = 
                parser.GetFullMetaData() ?? 
                throw new ArgumentException("Could not create macro item, because template has no valid meta data");

            DisplayName = MetaData.Header;

            ListName = template.sName;            

            // An explicit name wins. Without one, the generator derives a name from the template.
            // The result keys every message and cache lookup below.
            GeneratedSName = macroSName ?? sNameGenerator.GenerateEditorMacroSName(template);
        }

        #endregion protected constructors

        #region protected properties

        protected bool HasCachedInputs { get; }

        protected bool HasCachedOutputs { get; }

        /// <summary>
        /// GetInputs and GetOutputs hand out these lists themselves rather than copies, so a caller
        /// that changes them changes this item's state.
        /// </summary>
        protected readonly List<IIOElement> _CurrentInputs = [];

        protected readonly List<IIOElement> _CurrentOutputs = [];

        #endregion protected properties

        /// <summary>
        /// The constructor copies the caller's lists into these, but the entries themselves are
        /// shared; SyncCachedIOCollections writes Header back into them.
        /// </summary>
        protected List<IOItemData> CachedInputs { get; } = [];

        protected List<IOItemData> CachedOutputs { get; } = [];

        #region public properties

        public event EventHandler<IOElementEventArgs> IOElementSelected;

        public event EventHandler<IOElementEventArgs> IOElementMouseEnter;

        public event EventHandler<IOElementEventArgs> IOElementMouseLeave;

        #endregion public properties

        public abstract string ItemDescription { get; }

        public clsMacroVorlage UsedMacroTemplate { get; }

        public clsMacroTemplateMetaDataParser Parser { get; }

        public clsMacroTemplateMetaData MetaData { get; }

        public string GeneratedSName { get; protected set; } = string.Empty;

        public IEditorMacroSNameGenerator SNameGenerator { get; }

        /// <summary>
        /// Nothing in this class reads or writes this reference.
        /// </summary>
        public MacroItemBase CopiedFrom { get; set; } = null;

        #region public methods

        public virtual List<IIOElement> GetInputs()
        {
            return _CurrentInputs;
        }

        public virtual List<IIOElement> GetOutputs()
        {
            return _CurrentOutputs;
        }

        #endregion public methods

        #region public properties

        public DataItemBase BaseData =>
            Data;

        /// <summary>
        /// The setter removes the handler from the old instance before storing the new one. Because
        /// of this, reassigning the same instance still leaves exactly one subscription, and a
        /// replaced instance no longer drives IsActive.
        /// </summary>
        public clsMacro MacroInstance
        {
            get => _MacroInstance;
            set
            {
                if (_MacroInstance != null)
                {
                    _MacroInstance.PropertyChanged
                        -= MacroInstancePropertyChangedHandler;
                }

                _MacroInstance = value;

                if (_MacroInstance != null)
                {
                    // Any nonzero istAktiv counts as active; for example, both 1 and 2 give
                    // IsActive true.
                    IsActive = (_MacroInstance.istAktiv != 0);

                    CanToggleActive = true;

                    _MacroInstance.PropertyChanged
                        += MacroInstancePropertyChangedHandler;
                }
                else 
                {
                    CanToggleActive = false;
                }
            }
        }

        #endregion public properties

        #region protected methods

        /// <summary>
        /// Reads a named part from the applied control template, so a template must be set when
        /// this runs. If the part is missing, no handlers are attached and null is returned.
        /// </summary>
        protected Grid RegisterContentGrid()
        {
            Grid contentGrid = Template.FindName("PART_ContentGrid", this) as Grid;

            if (contentGrid != null)
            {
                contentGrid.MouseDown += MacroItemMouseDown;
                contentGrid.MouseEnter += Container_MouseEnter;
                contentGrid.MouseLeave += Container_MouseLeave;
            }

            return contentGrid;
        }

        /// <summary>
        /// Each menu item is looked up on its own, so a template without one of them still wires
        /// the others. If the menu part itself is absent, none of the items are searched for.
        /// </summary>
        protected ContextMenu RegisterMacroContextMenu()
        {
            _ContextMenu = Template.FindName("PART_ContextMenu", this) as ContextMenu;

            if (_ContextMenu != null)
            {
                MenuItem executeMacroMenuItem = Template.FindName("PART_ExecuteMacroMenuItem", this) as MenuItem;

                if (executeMacroMenuItem != null)
                {
                    executeMacroMenuItem.Click += ExecuteMacro_MenuItem_Click;
                }

                MenuItem toggleActiveMenuItem = Template.FindName("PART_ToggleActivityMenuItem", this) as MenuItem;

                if (toggleActiveMenuItem != null)
                {
                    toggleActiveMenuItem.Click += ToggleActive_MenuItem_Click;
                }

                MenuItem showPropsMenuItem = Template.FindName("PART_ShowPropertiesMenuItem", this) as MenuItem;

                if (showPropsMenuItem != null)
                {
                    showPropsMenuItem.Click += ShowProperties_MenuItem_Click;
                }
            }

            return _ContextMenu;
        }

        protected void TryOpenContextMenu()
        {
            // The null-conditional assignment does nothing when no context menu has been
            // registered.
            _ContextMenu?.IsOpen = true;
        }

        #endregion protected methods

        #region protected event handler

        protected void ExecuteMacro_MenuItem_Click(object sender, RoutedEventArgs e)
        {
            // Addresses the trigger by the generated name, not the template name, so two items
            // built from one template trigger separately.
            TriggerMacroMessage message = TriggerMacroMessage.ForMacro(GeneratedSName, true, "");

            ControlMessenger.Send(message);
        }

        protected void ShowProperties_MenuItem_Click(object sender, RoutedEventArgs e)
        {
            // The properties entry reuses whatever handles a double-click on the item instead of
            // opening properties by another path.
            RaiseMouseDoubleClick(sender, e);
        }

        /// <summary>
        /// Needs async void to match the click handler signature. Failures cannot escape to the
        /// caller because ToggleMacro catches its own exceptions.
        /// </summary>
        protected async void ToggleActive_MenuItem_Click(object sender, RoutedEventArgs e)
        {
            await ToggleMacro();
        }

        [RelayCommand]
        protected async Task ToggleMacro()
        {
            try
            {
                string macroSname = GeneratedSName;

                var message = new ToggleMacroIsActiveMessage(GeneratedSName);

                // The new state comes from the reply to this message rather than from flipping
                // IsActive locally. A null reply leaves IsActive unchanged and reports nothing.
                var result = await ControlMessenger.Send(message);

                if (result == null)
                {
                    return;
                }

                if (result.HasIssues)
                {
                    SendMessage($"Could not toggle isActive for macro {macroSname}, because: {result.Message}");

                    return;
                }

                // Status is the state reported back; the macro instance, if any, can later
                // overwrite it through its PropertyChanged handler.
                IsActive = result.Status;

                SendMessage($"Macro has been {(this.IsActive ? "activated" : "deactivated")}. Needs a transfer & reload for changes to take effect.");
                          
            }
            catch (Exception ex)
            {
                Trace.TraceError(ex.ToString());

                this.SendActivity(ex.Message, MessagePriority.Error);
            }          
        }

        #endregion protected event handler

        #region protected methods

        /// <summary>
        /// Merges saved IO layouts into freshly parsed ones. Matched IOs take the saved ID, input
        /// mode, fixed value, hidden and required flags, and position. Saved IOs with no parsed
        /// match are rebuilt and flagged obsolete. Parsed IOs that never appear in the cache are
        /// kept with their parsed settings.
        /// </summary>
        protected List<IOElement> SyncCachedIOCollections(List<IOElement> parsedIOs, List<IOItemData> cachedIOs)
        {
            var ordered = new List<IOElement>();

            var obsolet = new List<IOElement>();

            foreach (IOItemData cachedIO in cachedIOs)
            {
                string id = cachedIO.ID;

                // A cached entry without an ID is dropped entirely: it is neither matched nor
                // rebuilt as obsolete. A parsed IO of the same name then comes in with its parsed
                // settings unless another entry matches it.
                if (id == null) { 
                    Trace.TraceInformation($"{id} was null");
                    
                    continue;
                }

                // Matching is by IOName with an exact, case-sensitive comparison. A parsed IO
                // matched by two cached entries takes the later entry's settings and is added to
                // the ordered list once per match.
                IOElement parsedIO = parsedIOs.Find(x => string.Equals(x.IOName, cachedIO.IOName));

                if (parsedIO != null)
                {
                    parsedIO.ID = id;

                    parsedIO.MetaValueInputType = cachedIO.MetaValueInputType;

                    parsedIO.FixedValue = cachedIO.FixValue;

                    parsedIO.IsHidden = cachedIO.IsHidden;

                    parsedIO.IsRequired = cachedIO.IsRequired;

                    parsedIO.Position = cachedIO.Position;

                    ordered.Add(parsedIO);

                    // Writes the current display name back into the cache entry, so the saved data
                    // follows header changes in the template.
                    cachedIO.Header = parsedIO.GetDisplayName();
                }
                else
                {
                    // An entry whose element type is neither input nor output yields null here and
                    // is left out of the result.
                    IOElement oldIO = CreateIOFromCachedData(cachedIO);

                    if (oldIO != null)
                    {
                        oldIO.IsObsolete = true;

                        obsolet.Add(oldIO);
                    }
                }
            }

            // Example: cached A at position 2 and X at position 0, parsed A at 0 and B at 1. A
            // takes position 2, X has no match and becomes obsolete, and B is appended. X then
            // gets position 3, and the result is B, A, X.
            foreach (IOElement parsedIO in parsedIOs)
            {
                if (!ordered.Contains(parsedIO))
                {
                    ordered.Add(parsedIO);
                }
            }

            // Obsolete IOs are always placed after every parsed IO. For example, if the parsed
            // positions are 0, 3 and 5 and there are two obsolete IOs, they get positions 6 and 7.
            // If there are no parsed IOs, numbering starts at 1.
            if (obsolet.Count > 0)
            {
                int startPos = ordered.Count > 0 ? ordered.Max(x => x.Position) : 0;

                int newStartPos = startPos + 1;

                for (int index = 0; index < obsolet.Count; index++)
                {
                    obsolet[index].Position = newStartPos + index;
                }
            }

            // OrderBy is a stable sort, so IOs with equal positions keep the order in which they
            // were added: cache order first, then parse order.
            var sortedParsedIOs = ordered.OrderBy(x => x.Position);

            var finalIOCollection = sortedParsedIOs.Concat(obsolet).ToList();

            return finalIOCollection;
        }

        /// <summary>
        /// With no cache, the parsed IOs are returned as they are. With an empty cache list, the
        /// sync returns the parsed IOs with their parsed settings.
        /// </summary>
        protected List<IOElement> CreateIOs(List<clsIODKMetaData> metadata, IOElementType ioType, List<IOItemData> cachedItems = null)
        {
            // The parsed list arrives already sorted by position, and it is returned unchanged
            // when no cache is given.
            List<IOElement> parsedIOs = CreateIOsFromMetaData(metadata, ioType);

            List<IOElement> allIos = parsedIOs;

            if (cachedItems != null)
            {
                allIos = SyncCachedIOCollections(parsedIOs, cachedItems);
            }

            return allIos;
        }

        protected IOElement CreateIOFromCachedData(IOItemData cachedData)
        {
            // Only the element type picks which factory runs; any other value makes the method
            // return null before the ID check.
            IOElement ioElement = cachedData.IOElementType switch
            {
                IOElementType.Input => CreateInput(),
                IOElementType.Output => CreateOutput(),
                _ => null,
            };

            if (ioElement == null) { return null; }

            string id = cachedData.ID;

            string name = cachedData.IOName;

            // Unreachable from SyncCachedIOCollections, which skips null IDs first. Other callers
            // get an exception rather than an element without ID.
            if (id == null)
            {
                throw new ArgumentException("ID was null");
            }

            ioElement.DisplayName = ioElement.GetDisplayName();

            ioElement.ID = id;

            ioElement.IOName = name;

            // The rebuilt element takes its name, type, required, hidden, placeholder and position
            // flags from the cache. Input mode and fixed value are not set here.
            ioElement.IODKType = cachedData.IODKType;

            ioElement.IOParent = this;

            ioElement.IOElementType = cachedData.IOElementType;

            ioElement.IsRequired = cachedData.IsRequired;

            ioElement.IsHidden = cachedData.IsHidden;

            ioElement.IsPlaceholder = cachedData.IsPlaceholder;

            ioElement.Position = cachedData.Position;

            // Hidden IOs are collapsed, so they take no layout space rather than only being
            // invisible.
            ioElement.Visibility = cachedData.IsHidden ? Visibility.Collapsed : Visibility.Visible;


            // These subscriptions are the ones CleanIOs removes, so an element must end up in the
            // current lists for them to be detached later.
            ioElement.IOElementMouseDown += IOElementMouseDownHandler;

            ioElement.IOElementMouseEnter += IOElementMouseEnterHandler;

            ioElement.IOElementMouseLeave += IOElementMouseLeaveHandler;

            return ioElement;
        }

        protected abstract IOElement CreateInput();

        protected abstract IOElement CreateOutput();

        /// <summary>
        /// Metadata entries that yield no element are skipped. The result is ordered by metadata
        /// position, with ties kept in metadata order.
        /// </summary>
        protected List<IOElement> CreateIOsFromMetaData(List<clsIODKMetaData> metadata, IOElementType ioType)
        {
            var ioElements = new List<IOElement>();

            foreach (clsIODKMetaData item in metadata)
            {
                IOElement createdIO = CreateIOFromMetaData(item, ioType);

                if (createdIO != null)
                {
                    ioElements.Add(createdIO);
                }
            }

            var orderedIOs = ioElements.OrderBy(x => x.Position).ToList();

            return orderedIOs;
        }

        protected IOElement CreateIOFromMetaData(clsIODKMetaData metadata, IOElementType ioType)
        {
            IOElement ioElement = null;

            if (ioType == IOElementType.Input)
            {
                ioElement = CreateInput();

                // Placeholder inputs are named by PName and all others by SName. That name is what
                // syncing, copying and filtering later match on.
                ioElement.IOName = metadata.IsPlaceholder ? metadata.PName : metadata.SName;
            }
            else if (ioType == IOElementType.Output)
            {
                ioElement = CreateOutput();

                // Outputs always use SName, even when marked as placeholder.
                // SetDKReferencesForOutputs later resolves this name against the cache.
                ioElement.IOName = metadata.SName;
            }

            // Reached for any element type other than input or output, which makes
            // CreateIOsFromMetaData skip the entry.
            if (ioElement == null) { return null; }

            ioElement.DisplayName = metadata.Header;

            ioElement.IODKType = metadata.DKType;

            ioElement.IOParent = this;

            ioElement.IOElementType = ioType;

            ioElement.IsRequired = metadata.IsRequired;

            ioElement.IsPlaceholder = metadata.IsPlaceholder;

            ioElement.IsHidden = metadata.IsHidden;

            // IsTrigger is only set on this metadata path; elements rebuilt from cache keep their
            // default value.
            ioElement.IsTrigger = metadata.IsTrigger;

            ioElement.Position = metadata.Position;

            ioElement.Visibility = metadata.IsHidden ? Visibility.Collapsed : Visibility.Visible;


            ioElement.IOElementMouseDown += IOElementMouseDownHandler;

            ioElement.IOElementMouseEnter += IOElementMouseEnterHandler;

            ioElement.IOElementMouseLeave += IOElementMouseLeaveHandler;

            return ioElement;
        }


        protected void MacroItemMouseDown(object sender, MouseButtonEventArgs e)
        {
            // Left and middle clicks pass through untouched so the base class or parent can handle
            // selection and dragging.
            if (e.ChangedButton != MouseButton.Right)
            {
                return;
            }

            // The right click is marked handled before the menu check, so it stops routing even
            // when no menu exists.
            e.Handled = true;

            if (_ContextMenu == null)
            {
                return;
            }

            TryOpenContextMenu();
        }


        /// <summary>
        /// Re-raises with the macro item as sender and the element in the arguments. Listeners of
        /// the macro item therefore learn both the item and the IO without subscribing to each
        /// element.
        /// </summary>
        protected void IOElementMouseDownHandler(object sender, PointerEventArgs e)
        {
            if (sender is not IOElement source)
            {
                return;
            }

            IOElementSelected?.Invoke(this, new IOElementEventArgs(source));
        }

        protected void IOElementMouseEnterHandler(object sender, EventArgs e)
        {
            if (sender is not IOElement source)
            {
                return;
            }

            IOElementMouseEnter?.Invoke(this, new IOElementEventArgs(source));
        }

        protected void IOElementMouseLeaveHandler(object sender, EventArgs e)
        {
            if (sender is not IOElement source)
            {
                return;
            }

            IOElementMouseLeave?.Invoke(this, new IOElementEventArgs(source));
        }

        /// <summary>
        /// Lets derived code raise the selection event for an element directly. The sender
        /// parameter is ignored; the item is always the reported sender.
        /// </summary>
        protected void OnIOElementSelected(object sender, IOElement draggingSource)
        {
            IOElementSelected?.Invoke(this, new IOElementEventArgs(draggingSource));
        }

        protected void OnIOElementMouseEnter(object sender, IOElement element)
        {
            IOElementMouseEnter?.Invoke(this, new IOElementEventArgs(element));
        }

        protected void OnIOElementMouseLeave(object sender, IOElement element)
        {
            IOElementMouseLeave?.Invoke(this, new IOElementEventArgs(element));
        }


        /// <summary>
        /// Goes through the virtual getters, so an override that returns other lists changes which
        /// elements are detached. The lists themselves are not cleared.
        /// </summary>
        protected void CleanIOs()
        {
            List<IIOElement> inputs = GetInputs();

            List<IIOElement> outputs = GetOutputs();

            if (inputs != null)
            {
                foreach (IIOElement input in inputs)
                {
                    input.IOElementMouseDown -= IOElementMouseDownHandler;

                    input.IOElementMouseEnter -= IOElementMouseEnterHandler;

                    input.IOElementMouseLeave -= IOElementMouseLeaveHandler;
                }
            }

            if (outputs != null)
            {
                foreach (IIOElement output in outputs)
                {
                    output.IOElementMouseDown -= IOElementMouseDownHandler;

                    output.IOElementMouseEnter -= IOElementMouseEnterHandler;

                    output.IOElementMouseLeave -= IOElementMouseLeaveHandler;
                }
            }
        }

        /// <summary>
        /// An empty, whitespace or "*" filter matches everything. Template and display names are
        /// compared ignoring case, but IO names are compared case-sensitively. For example, "temp"
        /// matches the display name "Temperature" but not the IO name "Temp_In".
        /// </summary>
        protected bool DoesMacroFilterMatch(string filter)
        {
            if (string.IsNullOrWhiteSpace(filter))
            {
                return true;
            }

            if (filter.Equals("*"))
            {
                return true;
            }

            if (UsedMacroTemplate.sName.Contains(filter, StringComparison.InvariantCultureIgnoreCase))
            {
                return true;
            }

            if (DisplayName.Contains(filter, StringComparison.InvariantCultureIgnoreCase))
            {
                return true;
            }           

            foreach (IIOElement input in GetInputs())
            {
                if (input.IOName?.Contains(filter) ?? false)
                {
                    return true;
                }
            }

            foreach (IIOElement output in GetOutputs())
            {
                if (output.IOName?.Contains(filter) ?? false)
                {
                    return true;
                }
            }

            return false;
        }

        public void SetDKReferencesForOutputs(clsCacheBase cache)
        {
            string editorMacroSName = GeneratedSName;

            List<IOutputElement> outputs = _CurrentOutputs.OfType<IOutputElement>().ToList();         

            foreach (IOutputElement output in outputs)
            {
                // Outputs that already hold a data config are left alone, so repeated calls only
                // fill in the ones still missing.
                if (output.OutputDK != null)
                {
                    continue;
                }

                string outputName = output.IOName;

                if (string.IsNullOrWhiteSpace(outputName))
                {
                    continue;
                }

                // Example: with GeneratedSName "M12", the output name "$NAME$_Out" becomes
                // "M12_Out" before the lookup, because the replacement ignores case.
                if (outputName.Contains("$name$", StringComparison.InvariantCultureIgnoreCase))
                {
                    outputName = outputName.Replace("$name$", editorMacroSName, StringComparison.InvariantCultureIgnoreCase);
                }

                // A name that is not in the cache leaves OutputDK null, so a later call with a
                // fuller cache can still resolve it.
                if (!cache.NewDKCacheDictionary.TryGetValue(outputName, out clsDataKonfig outputDK))
                {
                    continue;
                }

                output.OutputDK = outputDK;
            }
        }

        public void SetMacroItemReference(clsCacheBase cache)
        {
            string macroname = GeneratedSName;

            // Looks the macro up by an exact match on the generated name. With no match, the
            // current MacroInstance is kept rather than cleared.
            clsMacro instance = cache.CachedMacros.FirstOrDefault(x => string.Equals(x.sName, macroname));

            if (instance != null)
            {
                this.MacroInstance = instance;
            }
        }

        public void CopySettings(MacroItemBase itemToCopyFrom)
        {
            // Source items of any other type are ignored, and no setting is copied from them.
            if (itemToCopyFrom is not MacroItem itemToCopy)
            {
                return;
            }


            DisplayName = itemToCopy.DisplayName;

            List<IIOElement> inputsToCopy = itemToCopy.GetInputs();

            List<IIOElement> outputsToCopy = itemToCopy.GetOutputs();

            List<IIOElement> inputsToEdit = this._CurrentInputs;

            List<IIOElement> outputsToEdit = this._CurrentOutputs;

            if (inputsToCopy?.Count > 0)
            {
                foreach (IIOElement input in inputsToCopy)
                {
                    // Inputs pair up by exact IOName. Inputs of this item with no counterpart in
                    // the source keep their own settings.
                    IIOElement matchingInput = inputsToEdit.FirstOrDefault(x => x.IOName == input.IOName);

                    if (matchingInput == null)
                    {
                        Trace.TraceInformation($"Attempted to copy input settings for input {input.IOName}, but could not find the correct input in the copied item.");

                        continue;
                    }

                    matchingInput.MetaValueInputType = input.MetaValueInputType;

                    matchingInput.FixedValue = input.FixedValue;

                    matchingInput.Position = input.Position;
                }
            }

            if (outputsToCopy?.Count > 0)
            {
                foreach (IIOElement output in outputsToCopy)
                {
                    IIOElement matchingOutput = outputsToEdit.FirstOrDefault(x => x.IOName == output.IOName);

                    if (matchingOutput == null)
                    {
                        Trace.TraceInformation($"Attempted to copy output settings for output {output.IOName}, but could not find the correct output in the copied item.");

                        continue;
                    }

                    // For outputs, only the position is taken over; input mode and fixed value are
                    // copied for inputs alone.
                    matchingOutput.Position = output.Position;
                }
            }
        }

        #endregion protected methods

        [RelayCommand]
        protected void ElementSelected(MouseButtonEventArgs e)
        {
            // A command invoked without event arguments is ignored, since the base mouse-down path
            // needs them.
            if (e == null) { return; }

            Container_MouseDown(this, e);
        }

        /// <summary>
        /// Reacts to any property change on the instance and re-reads istAktiv each time, so no
        /// property name needs to be checked.
        /// </summary>
        private void MacroInstancePropertyChangedHandler(object sender, PropertyChangedEventArgs e)
        {
            if (sender is not clsMacro instance)
            {
                return;
            }

            bool isActive = instance.istAktiv != 0;

            IsActive = isActive;
        }
        
    }
}
