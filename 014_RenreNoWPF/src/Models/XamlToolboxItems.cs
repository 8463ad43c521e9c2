/*
 * Models the entries of a XAML toolbox. Each item holds text to insert into XAML. Items built with
 * a replacement list treat that text as a composite format string whose placeholders are filled
 * from user inputs. Control items add a control type and optional style choices, and replace items
 * add a replace type. Each input turns its combobox, text or toggle value into a string through
 * GetSelectedValue, and GetResultText fills those strings into the insert text in list order. Two
 * template selectors pick the DataTemplate for an item and for each of its inputs.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace RenreNo.WPF.Models
{
    /// <summary>
    /// The constructors differ only in which of description, detail, documentation address and
    /// replacement inputs they take; omitted values fall back to the description or the shared
    /// default address.
    /// </summary>
    public abstract class XamlToolboxItem : ObservableObject
    {
        /// <summary>
        /// Fallback documentation address for the two constructors that take no documentation
        /// string.
        /// </summary>
        protected static Uri _DefaultUri = new("http://tfs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki");
        public string Description { get; }
        public string DetailDescription { get; }
        public Uri DocumentationURI { get; }
        public string InsertText { get; }
        /// <summary>
        /// Set only by the constructor taking a replacement list, and only when that list is not
        /// null; an empty list still sets it.
        /// </summary>
        public bool InsertTextIsFormatString { get; }
        /// <summary>
        /// An input's position in this list is the placeholder index it fills: the first supplies
        /// {0}, the second {1}.
        /// </summary>
        public List<XamlToolboxInputReplacementItem> ReplacementHelperItems { get; } = [];

        /// <summary>
        /// Basic constructor.
        /// </summary>
        public XamlToolboxItem(string description, string insertText)
        {
            Description = description;
            DetailDescription = description;
            DocumentationURI = _DefaultUri;
            InsertText = insertText;
        }
        /// <summary>
        /// For user defined macros
        /// </summary>
        public XamlToolboxItem(string description, string detailDescription, string insertText)
        {
            Description = description;
            DetailDescription = detailDescription;
            DocumentationURI = _DefaultUri;
            InsertText = insertText;
        }
        /// <summary>
        /// For user defined macros
        /// </summary>
        public XamlToolboxItem(string description, string detailDescription, string documentationURI, string insertText)
        {
            Description = description;
            DetailDescription = detailDescription;
            // Throws if the string is null or not a valid absolute URI, so callers must pass a
            // full address.
            DocumentationURI = new Uri(documentationURI);
            InsertText = insertText;
        }

        /// <summary>
        /// For user defined macros
        /// </summary>
        public XamlToolboxItem(string description, string detailDescription, string documentationURI, string insertText, List<XamlToolboxInputReplacementItem> replacementHelperItems)
        {
            Description = description;
            DetailDescription = detailDescription;
            DocumentationURI = new Uri(documentationURI);
            InsertText = insertText;
            if (replacementHelperItems is not null)
            {
                ReplacementHelperItems.AddRange(replacementHelperItems);
                InsertTextIsFormatString = true;
            }
        }

        /// <summary>
        /// Returns a string to write into the XAML to define the control. May include any inputs the user selected for replacements. Uses string format and InputReplacementItems.
        /// </summary>
        public string GetResultText()
        {
            if (InsertTextIsFormatString)
            {
                // Each input renders through its own GetSelectedValue, so style names arrive
                // already wrapped and toggles arrive as True or False.
                string[] vals = ReplacementHelperItems.Select(x => x.GetSelectedValue()).ToArray();
                try
                {
                    // Example: the template <TextBox Text="{0}" IsEnabled="{1}"/> with text input
                    // Name and an unset toggle yields <TextBox Text="Name" IsEnabled="False"/>;
                    // literal XAML braces, such as markup extensions, must be doubled in the
                    // template.
                    return string.Format(InsertText, vals);
                }
                catch (Exception ex) // If anything went wrong return the unformatted string
                {
                    // A placeholder beyond the input count, such as {2} with two inputs or {0}
                    // with an empty list, or unbalanced braces, throws FormatException, and the
                    // raw template is returned instead.
                    Debug.WriteLine(ex);
                    return InsertText;
                }
            }
            else
                return InsertText;
        }
    }

    /// <summary>
    /// Represents a single control that is part of a Toolbox Group, shows name, description, and XAML insert.
    /// </summary>
    public class XamlToolboxControlItem : XamlToolboxItem
    {
        /// <summary>
        /// Derived on each read from ControlType through an extension method rather than stored.
        /// </summary>
        public string ControlName => ControlType.GetSimonControlName();
        public XamlControlType ControlType { get; }
        public List<XamlControlStyleItem> AvailableXamlStyles { get; } = [];
        /// <summary>
        /// Computed once in the style-list constructor; the other two constructors leave it false
        /// and the style list empty.
        /// </summary>
        public bool HasAvailableStyles { get; }

        public XamlToolboxControlItem(XamlControlType controlType, string description, string insertText)
            : base(description, insertText)
        {
            ControlType = controlType;
        }

        public XamlToolboxControlItem(XamlControlType controlType, string description, string detailDescription, string documentationURI, string insertText, List<XamlToolboxInputReplacementItem> replacementHelperItems)
            : base(description, detailDescription, documentationURI, insertText, replacementHelperItems)
        {
            ControlType = controlType;
        }

        public XamlToolboxControlItem(XamlControlType controlType, string description, string detailDescription, string documentationURI, string insertText, List<XamlToolboxInputReplacementItem> replacementHelperItems, List<XamlControlStyleItem> availableXamlStyles)
            : base(description, detailDescription, documentationURI, insertText, replacementHelperItems)
        {
            ControlType = controlType;
            if (availableXamlStyles != null)
                AvailableXamlStyles.AddRange(availableXamlStyles);

            HasAvailableStyles = AvailableXamlStyles.Count > 0;
        }
    }
    /// <summary>
    /// Pairs a style resource key with the text shown for it.
    /// </summary>
    public class XamlControlStyleItem
    {
        public string StyleKey { get; }
        public string Description { get; }

        public XamlControlStyleItem(string styleKey, string description)
        {
            StyleKey = styleKey;
            Description = description;
        }

        /// <summary>
        /// One shared entry with a dash for both key and text.
        /// </summary>
        public static XamlControlStyleItem None { get; } = new("-", "-");
    }

    /// <summary>
    /// Represents a single SiMon Replacements (e.g. [PP] that is part of a Toolbox Group, shows name, description, and XAML insert.
    /// </summary>
    public class XamlToolboxReplaceItem : XamlToolboxItem
    {

        /// <summary>
        /// Each constructor forwards its extra arguments to the matching base constructor; only the
        /// last one enables format-string insertion.
        /// </summary>
        public XamlReplaceType ReplaceType { get; }

        public XamlToolboxReplaceItem(XamlReplaceType replaceType, string description, string insertText)
            : base(description, insertText)
        {
            ReplaceType = replaceType;
        }

        public XamlToolboxReplaceItem(XamlReplaceType replaceType, string description, string detailDescription, string insertText)
            : base(description, detailDescription, insertText)
        {
            ReplaceType = replaceType;
        }

        public XamlToolboxReplaceItem(XamlReplaceType replaceType, string description, string detailDescription, string documentationURI, string insertText)
            : base(description, detailDescription, documentationURI, insertText)
        {
            ReplaceType = replaceType;
        }

        public XamlToolboxReplaceItem(XamlReplaceType replaceType, string description, string detailDescription, string documentationURI, string insertText, List<XamlToolboxInputReplacementItem> replacementHelperItems)
            : base(description, detailDescription, documentationURI, insertText, replacementHelperItems)
        {
            ReplaceType = replaceType;
        }
    }

    /// <summary>
    /// User supported string insert
    /// </summary>
    public class XamlToolboxInputReplacementItem : ObservableObject
    {
        /// <summary>
        /// Backs ComboboxSelection and TextInsert inputs, while _ToggleValue backs
        /// BooleanSelection.
        /// </summary>
        private string _SelectedValue = "";
        private bool _ToggleValue = false;
        /// <summary>
        /// Stored with the input, but GetResultText orders placeholders by list position, not by
        /// this number.
        /// </summary>
        public int FormatIdentifier { get; }
        public InputType InputType { get; }
        public string Description { get; }
        public string DetailDescription { get; }
        public ObservableCollection<string> ItemSource { get; } = [];
        public bool IsStyleReplacement { get; }

        /// <summary>
        /// Produces the combobox choices; the default yields an empty list, so refreshing an input
        /// built without a generator just clears ItemSource.
        /// </summary>
        public Func<List<string>> ItemSourceGenerator { get; private set; } = () => new List<string>();

        /// <summary>
        /// Lets the view rerun the generator on demand; the command can always execute.
        /// </summary>
        public ICommand UpdateItemSourceCommand => new RelayCommand(UpdateItemSource, () => true);

        public XamlToolboxInputReplacementItem(InputType inputType, int formatIdentifier, string description, string detail, Func<List<string>>? selectionItemGenerator = null, bool isStyleReplacement = false)
        {
            FormatIdentifier = formatIdentifier;
            InputType = inputType;
            Description = description;
            DetailDescription = detail;
            IsStyleReplacement = isStyleReplacement;
            if (selectionItemGenerator is not null)
            {
                ItemSourceGenerator = selectionItemGenerator;
                // Fills the choices at once, so ItemSource has entries before any refresh command
                // runs.
                UpdateItemSource();
            }

        }

        private void UpdateItemSource()
        {
            List<string> items = ItemSourceGenerator.Invoke();
            // Read before clearing, because a bound selector may reset SelectedValue when the
            // items it shows are removed.
            string value = SelectedValue;
            ItemSource.Clear();
            foreach (var item in items)
                ItemSource.Add(item);
            // Restored only when the value is non-blank and still offered; otherwise whatever
            // value is current after the refill stays.
            if (!string.IsNullOrWhiteSpace(value) && items.Contains(value))        // Ensure the selected value is updated after the source changes
            {
                SelectedValue = value;
            }

        }

        public string GetSelectedValue()
        {
            // Example: a style input with SelectedValue AccentStyle yields {StaticResource
            // AccentStyle}; a plain combobox or text input yields its text unchanged; an unlisted
            // input type yields an empty string.
            return InputType switch
            {
                InputType.ComboboxSelection => IsStyleReplacement ? "{StaticResource " + SelectedValue + "}" : SelectedValue,
                InputType.TextInsert => SelectedValue,
                InputType.BooleanSelection => ToggleValue ? "True" : "False",
                _ => "",
            };
        }

        public string SelectedValue
        {
            get => _SelectedValue;
            set => SetProperty(ref _SelectedValue, value);
        }
        public bool ToggleValue
        {
            get => _ToggleValue;
            set => SetProperty(ref _ToggleValue, value);
        }
    }

    /// <summary>
    /// Selects which template to use depending in the type of tool box item (base, or single/multi with replacements).
    /// </summary>
    public class XamlControlTemplateSelector : DataTemplateSelector
    {
        /// <summary>
        /// Both must be set before use; left unset, they are null despite the non-null annotation.
        /// </summary>
        public DataTemplate NoReplacementsDataTemplate { get; set; } = default!;
        public DataTemplate ReplacementsDataTemplate { get; set; } = default!;

        public override DataTemplate? SelectTemplate(object item, DependencyObject container)
        {
            // Format-string items get the replacements template and other toolbox items the plain
            // one; a non-toolbox object gets null, which leaves the choice to WPF's default
            // presentation.
            return item is XamlToolboxItem x ? (x.InsertTextIsFormatString ? ReplacementsDataTemplate : NoReplacementsDataTemplate) : null;
        }
    }

    /// <summary>
    /// Selects which template to use depending in the control replacement type (user selection, toggle, text insert).
    /// </summary>
    public class XamlControlReplacementTemplateSelector : DataTemplateSelector
    {
        public DataTemplate TextInsertTemplate { get; set; } = default!;
        public DataTemplate ComboboxSelectionTemplate { get; set; } = default!;
        public DataTemplate BooleanSelectionTemplate { get; set; } = default!;

        public override DataTemplate? SelectTemplate(object item, DependencyObject container)
        {
            // Covers the same input kinds that GetSelectedValue renders; an unknown InputType or a
            // non-input object falls through to null.
            if (item is XamlToolboxInputReplacementItem x)
            {
                switch (x.InputType)
                {
                    case InputType.TextInsert:
                        return TextInsertTemplate;
                    case InputType.ComboboxSelection:
                        return ComboboxSelectionTemplate;
                    case InputType.BooleanSelection:
                        return BooleanSelectionTemplate;
                    default:
                        break;
                }
            }
            return null;
        }
    }
}
