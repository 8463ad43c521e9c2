/*
 * Builds file contents from a set of templates by replacing placeholder keys with values, as a
 * fluent builder whose setters return the derived builder type. Initialise loads the templates
 * from the provider picked by the derived class's identifier, gathers every placeholder key they
 * declare and maps each key to itself, so a placeholder that is never set stays in the output
 * unchanged. Derived classes then set values, and Build fills the meta-information placeholder,
 * runs the BeforeBuild hook, applies the replacements to each template and reports the keys that
 * were never set. Initialise must run first, because SetVariable ignores keys that are not yet in
 * the replacement dictionary.
 */
using System.Text;
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Interfaces.Templates;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;

namespace SiMon_Common.Packages.FileBuilder;

/// <summary>
/// TBuilder is the deriving class itself, which lets each fluent method cast this to TBuilder and
/// hand back the concrete builder, so a chain of calls keeps access to the derived class's own
/// setters.
/// </summary>
public abstract class AbstractTemplateFileBuilder<TBuilder> : ITemplateFileBuilder<TBuilder>
    where TBuilder:AbstractTemplateFileBuilder<TBuilder>
{
    protected readonly ITemplateProviderFactory _TemplateProviderFactory;
    protected readonly IExtendedLogger _Logger;

    protected AbstractTemplateFileBuilder(ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger)
    {
        _TemplateProviderFactory = templateProviderFactory;
        _Logger = logger;
    }
    #region control flow

    /// <summary>
    /// Union of the placeholder keys declared by all loaded templates, so a key used in several
    /// templates appears once and gets a single value.
    /// </summary>
    private readonly HashSet<string> _ReplacementKeys= [];
    private readonly TemplateDataCollection _Templates = [];
    /// <summary>
    /// Maps each placeholder to its replacement text; it is filled during Initialise and changed
    /// only for keys that already exist.
    /// </summary>
    private readonly Dictionary<string, string> _Replacements = [];
    /// <summary>
    /// True once a key's value has been set through SetVariable; Build reports the keys still false
    /// as forgotten replacements.
    /// </summary>
    private readonly Dictionary<string, bool> _ReplacementValuesHaveBeenSet = [];
    private readonly Dictionary<string, bool> _ReplacementValuesWasOptional = [];

    /// <summary>
    /// returns the key that can be used for <see cref="ITemplateProviderFactory.Get"/>
    /// </summary>
    protected abstract string GetTemplatesIdentifier();
    /// <summary>
    /// used for $meta-information$
    /// </summary>
    protected bool Overridable { get; set; } = true;
    protected string SimonRoot { get; set; } = string.Empty;
    /// <summary>
    /// Records whether SetSimonRootPath ran, since SimonRoot itself starts as an empty string.
    /// </summary>
    protected bool SimonRootHasBeenSet { get; set; }
    /// <summary>
    /// True if at least one of the setters has been called
    /// </summary>
    protected bool MetaInformationHasBeenSet { get; set; }
    
    protected string Description { get; set; } = string.Empty;
    /// <summary>
    /// SetTags appends to this list, so repeated calls add up rather than replace earlier tags.
    /// </summary>
    protected List<string> Tags { get; } = [];
    /// <summary>
    /// Calling this again clears the keys, the replacement values and the tracker before rebuilding
    /// them, so any values set earlier are lost.
    /// </summary>
    public TBuilder Initialise()
    {
        var templateCollection = GetTemplates();
        _Templates.Add(templateCollection);

        FindReplacementKeys();
        InitialiseVariableDictionary();
        return (TBuilder)this;
    }
    protected virtual void BeforeBuild() { }
    /// <summary>
    /// AddMetaInformation and BeforeBuild run before the replacements are copied and applied, so
    /// values they set appear in both the result's replacement list and the file contents.
    /// </summary>
    public TemplateFileBuilderResult Build()
    {
        AddMetaInformation();
        BeforeBuild();
        var result = new TemplateFileBuilderResult();
        result.Templates.Add(_Templates);
        result.Replacements.AddRange(_Replacements, true);

        // Every template uses the same replacement dictionary, keyed in the result by its file
        // name.
        foreach (var (fileName ,templateEntry) in _Templates)
        {
            var resultContent = ApplyReplacementsToTemplateCode(templateEntry);
            result.FileContent.Add(fileName, resultContent);
        }

        // Runs after the content is built, so it also sees the meta-information value set at the
        // start of Build.
        var forgottenReplacements = EvaluateForgottenReplacements();
        result.ForgottenReplaces.AddRange(forgottenReplacements);
        return result;
    }

    private IEnumerable<ForgottenReplacement> EvaluateForgottenReplacements()
    {
        // Keys whose flag is still false; each becomes a forgotten entry carrying the optional
        // flag stored for that key.
        var notSetValues = _ReplacementValuesHaveBeenSet.Where(x => !x.Value).Select(x => x.Key);
        return notSetValues.Select(x => new ForgottenReplacement(x, _ReplacementValuesWasOptional[x]));
    }

    protected virtual TemplateDataCollection GetTemplates()
    {
        var identifier = GetTemplatesIdentifier();
        // A null provider for the identifier becomes an InvalidOperationException that names the
        // missing key.
        var factory = _TemplateProviderFactory.Get(identifier) ?? throw new InvalidOperationException($"No template provider for key {identifier} registered");
        return factory.GetTemplateData();
    }
    private string ApplyReplacementsToTemplateCode(TemplateData templateData)
    {
        var content = templateData.Content;
        return ApplyReplaces(content, _Replacements);
    }

    private void FindReplacementKeys()
    {
        _ReplacementKeys.Clear();

        // Only each template's declared ReplacementVariables count; text in the content that looks
        // like a placeholder but is not declared is never replaced.
        foreach (var (_, variable) in _Templates)
        {
            var keys = variable.ReplacementVariables;
            foreach (var key in keys)
                _ReplacementKeys.Add(key);
        }
    }
    /// <summary>
    /// Gives derived code a new dictionary with the current keys, each mapped to itself like the
    /// main dictionary after Initialise, for use with the static SetVariable and ApplyReplaces.
    /// </summary>
    protected Dictionary<string, string> GetEmptyReplacementDictionary() => CreateEmptyVariableDictionary(_ReplacementKeys);
    protected Dictionary<string, string> InitialiseVariableDictionary()
    {
        var result = InitialiseVariableDictionary(_Replacements, _ReplacementKeys);

        // The tracker is rebuilt from the same keys, so it always holds exactly the keys of the
        // replacement dictionary.
        InitialiseReplacementTracker();
        return result;
    }
    private void InitialiseReplacementTracker()
    {
        _ReplacementValuesHaveBeenSet.Clear();
        _ReplacementValuesWasOptional.Clear();
        foreach (var key in _ReplacementKeys)
        {
            _ReplacementValuesHaveBeenSet.Add(key, false);
            _ReplacementValuesWasOptional.Add(key, false);
        }
    }
    #endregion
    #region meta-information
    /// <summary>
    /// Does not set MetaInformationHasBeenSet, so setting only the root path still leaves the
    /// meta-information placeholder empty.
    /// </summary>
    public TBuilder SetSimonRootPath(string path)
    {
        SimonRoot = path;
        SimonRootHasBeenSet = true;
        return (TBuilder)this;
    }
    /// <inheritdoc cref="SetDontOverride(bool)"/>
    public TBuilder SetDontOverride()
    {
        Overridable = false;
        MetaInformationHasBeenSet = true;
        return (TBuilder)this;
    }
    /// <summary>
    /// If <paramref name="dontOverwrite"/> <see cref="Overridable"/> = <see langword="false"/>
    /// </summary>
    /// <param name="dontOverwrite"></param>
    /// <returns></returns>
    public TBuilder SetDontOverride(bool dontOverwrite)
    {
        // Passing false changes nothing, so this overload cannot turn Overridable back to true
        // once it is false.
        if (!dontOverwrite)
            return (TBuilder)this;

        Overridable = false;
        MetaInformationHasBeenSet = true;
        return (TBuilder)this;
    }
    public TBuilder SetDescription(string description)
    {
        Description = description;
        MetaInformationHasBeenSet = true;
        return (TBuilder)this;
    }
    public TBuilder SetTags(IEnumerable<string> tags)
    {
        Tags.AddRange(tags);
        MetaInformationHasBeenSet = true;
        return (TBuilder)this;
    }

    protected TBuilder SetEmpty(string key, bool wasOptional = false)
    {
        return SetVariable(key, string.Empty, wasOptional);
    }

    private void AddMetaInformation()
    {
        // With no meta setter called, the placeholder is set to an empty string rather than left
        // as its own key text.
        if (!MetaInformationHasBeenSet)
        {
            SetMetaInformation(string.Empty);
            return;
        }
        var metaInformationBuilder = new StringBuilder();
        
        AddMetaInformation(metaInformationBuilder);

        var value = metaInformationBuilder.ToString();
        // A derived override that writes nothing also ends as an empty value.
        if (metaInformationBuilder.Length == 0)
        {
            SetMetaInformation(string.Empty);
            return;
        }
        SetMetaInformation(value);
    }
    /// <summary>
    /// xml file can redefine the entire method if they need to
    /// </summary>
    /// <param name="metaInformationBuilder"></param>
    protected virtual void AddMetaInformation(StringBuilder metaInformationBuilder)
    {
    }
    /// <summary>
    /// Replaces <c>$meta-information$</c>
    /// </summary>
    /// <param name="value"></param>
    /// <returns></returns>
    protected TBuilder SetMetaInformation(string value)
    {
        // If no template declares this key, SetVariable ignores the call and nothing is replaced.
        return SetVariable("$meta-information$", value);
    }

    #endregion


    /// <summary>
    /// Sets the value of a template variable 
    /// </summary>
    /// <param name="key"></param>
    /// <param name="value"></param>
    /// <returns>The builder; unchanged if the <paramref name="key"/> was not found</returns>
    protected TBuilder SetVariable(string key, string value, bool wasOptional = false, bool matchCase = true)
    {
        // For a case-insensitive lookup the first existing key that matches ignoring case is used,
        // for example "$Name$" finds "$name$"; with no match the key stays as given and the next
        // check returns unchanged.
        if (!matchCase)
            key = _Replacements.Keys.FirstOrDefault(x => x.Equals(key, StringComparison.OrdinalIgnoreCase)) ?? key;
        if (!_Replacements.ContainsKey(key))
            return (TBuilder)this;

        // Values are trimmed, so leading and trailing whitespace or line breaks never reach the
        // output.
        value = value.Trim();

        _Replacements[key] = value;
        _ReplacementValuesHaveBeenSet[key] = true;
        _ReplacementValuesWasOptional[key] = true;
        return (TBuilder)this;
    }
    /// <summary>
    /// Same trimming rule as the instance overload, but it works on a caller's dictionary, changes
    /// no tracker and reports through its return value whether the key existed.
    /// </summary>
    protected static bool SetVariable(Dictionary<string, string> replacementDictionary, string key, string value)
    {
        if (!replacementDictionary.ContainsKey(key))
            return false;

        value = value.Trim();

        replacementDictionary[key] = value;
        return true;
    }
    protected static string ApplyReplaces(string input, Dictionary<string, string> replaces)
    {
        // Replacements run one after another in the dictionary's order with ordinal matching, so a
        // value that contains another key can itself be replaced: with "$a$" to "x$b$" applied
        // before "$b$" to "y", the text "$a$" ends as "xy".
        foreach (var (originalWord, newWord) in replaces)
        {
            input = input.Replace(originalWord, newWord);
        }

        return input;
    }
    /// <summary>
    /// Will use the provided variables as key, and empty string as values
    /// </summary>
    /// <param name="variables"></param>
    /// <returns></returns>
    protected static Dictionary<string, string> CreateEmptyVariableDictionary(IEnumerable<string> variables)
    {
        // A fresh dictionary is passed in, so nothing is shared with the builder's own dictionary.
        return InitialiseVariableDictionary([], variables);
    }
    /// <summary>
    /// Will use the provided variables as key, and empty string as values
    /// </summary>
    /// <param name="dictionary"></param>
    /// <param name="variables"></param>
    /// <returns></returns>
    protected static Dictionary<string, string> InitialiseVariableDictionary(Dictionary<string, string> dictionary, IEnumerable<string> variables)
    {
        dictionary.Clear();
        foreach (var key in variables)
        {
            // Each key maps to itself, so applying the dictionary before any value is set leaves
            // the text unchanged; Add throws if the variables contain the same key twice.
            dictionary.Add(key, key);
        }

        return dictionary;
    }

    /// <summary>
    /// Matches only the exact builder type; a base type or an interface given as T returns false.
    /// </summary>
    public bool AppliesTo<T>() => typeof(T) == typeof(TBuilder);
}
