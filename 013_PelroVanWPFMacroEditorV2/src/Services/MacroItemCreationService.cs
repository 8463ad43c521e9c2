/*
 * Turns a macro template into a new MacroItem for the editor workspace. It passes the injected
 * name generator, logger and messenger on to every item it creates.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Services;

namespace PelroVan.WPF.MacroEditorV2.Services;

public class MacroItemCreationService : IMacroItemCreationService
{
    private readonly clsCacheBase _Cache;
    private readonly ILogger _Logger;
    private readonly IEditorMacroSNameGenerator _EditorMacroSNameGenerator;
    private readonly IMessenger _Messenger;

    public MacroItemCreationService(clsCacheBase cache, ILogger logger, IEditorMacroSNameGenerator sNameGenerator, IMessenger messenger)
    {
        _Cache = cache;
        _Logger = logger;
        _EditorMacroSNameGenerator = sNameGenerator;
        _Messenger = messenger;
    }
    public MacroItem Create(clsMacroVorlage template)
    {
        // A new metadata parser is built on each call, so every created item gets its own parser
        // over the given template.
        var parser = new clsMacroTemplateMetaDataParser(template, true);
        // Target-typed new constructs the MacroItem return type, and every item receives the same
        // shared service instances.
        return new(template, parser, _EditorMacroSNameGenerator, _Logger, _Messenger);
    }
}
